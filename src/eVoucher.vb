Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.IO
Public Class JsonTools
    ''' <summary>
    ''' True for any well-formed JSON value, whether object, array or scalar. Every parse error maps
    ''' to False.
    ''' </summary>
    Function IsValidJson(jsonText As String) As Boolean
        Try
            Linq.JToken.Parse(jsonText)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only the top-level keys of an object, by exact case. Arrays, scalars and invalid text
    ''' give False instead of an exception.
    ''' </summary>
    Function HasProperty(jsonText As String, propertyName As String) As Boolean
        Try
            Dim jsonObj = Linq.JObject.Parse(jsonText)
            Return jsonObj.ContainsKey(propertyName)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing property makes GetValue return Nothing, so ToString throws; HasProperty can be
    ''' checked first. String values come back without quotes, and objects come back as JSON text.
    ''' </summary>
    Function GetPropertyValue(jsonText As String, propertyName As String) As String
        Dim jsonObj = Linq.JObject.Parse(jsonText)
        Return jsonObj.GetValue(propertyName).ToString
    End Function

    ''' <summary>
    ''' Each element becomes a string: ["a",1] gives "a" and "1", and nested objects come back as
    ''' JSON text. Text that is not an array throws.
    ''' </summary>
    Function GetArray(jsonText As String) As String()
        Dim result As New List(Of String)
        Dim jsonArr = Linq.JArray.Parse(jsonText)
        For Each item In jsonArr
            result.Add(item.ToString)
        Next
        Return result.ToArray
    End Function

End Class

Public Class Logger

    ''' <summary>
    ''' When this path is empty or unset, every logging method does nothing.
    ''' </summary>
    Private _logDirPath As String
    Private ReadOnly _logFileName As String = "eRacunLog.txt"
    Private ReadOnly _logRequestFileName As String = "requestMessage.txt"
    Private ReadOnly _logResponseFileName As String = "responseMessage.txt"

    Public Property LogDirPath As String
        Get
            Return _logDirPath
        End Get
        Set(value As String)
            _logDirPath = value
        End Set
    End Property

    ''' <summary>
    ''' Appends one line prefixed with the local time. I/O errors are swallowed, so logging never
    ''' interrupts the caller.
    ''' </summary>
    Public Sub AppendLogMessage(message As String)
        If Not String.IsNullOrEmpty(_logDirPath) Then
            Try
                Using sw As StreamWriter = File.AppendText(Path.Combine(_logDirPath, _logFileName))
                    sw.WriteLine(DateTime.Now.ToString & " " & message)
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the whole file on each call, so it keeps only the latest content.
    ''' </summary>
    Public Sub WriteLogFile(fileName As String, message As String)
        If String.IsNullOrEmpty(_logDirPath) Then Exit Sub
        Try
            File.WriteAllText(Path.Combine(_logDirPath, fileName), message)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The request file holds only the most recent request, prefixed with the time and the method
    ''' URI.
    ''' </summary>
    Public Sub LogRequestMessage(apiMethodUri As String, requestMessage As String)
        Dim logTxt = DateTime.Now.ToString & " " & apiMethodUri & vbCrLf & requestMessage
        WriteLogFile(_logRequestFileName, logTxt)
    End Sub

    Public Sub LogResponseMessage(apiMethodUri As String, responseMessage As String)
        Dim logTxt = DateTime.Now.ToString & " " & apiMethodUri & vbCrLf & responseMessage
        WriteLogFile(_logResponseFileName, logTxt)
    End Sub

End Class
