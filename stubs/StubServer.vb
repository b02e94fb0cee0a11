' Shared plumbing of the stand-ins: the HttpListener, the request/response shapes the service
' stand-ins work on, the demo companies of participants.json and the UBL fields they read.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json.Linq

''' <summary>
''' One listener on http://127.0.0.1:port/ serving /mojeracun/, /fina/, /pondi/,
''' /dbinformatika/ and /porezna/. Each instance has its own in-memory state.
''' </summary>
Public Class StubServer
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _services As New Dictionary(Of String, Func(Of StubRequest, StubResponse))(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property BaseUrl As String

    Public Sub New(port As Integer)
        BaseUrl = "http://127.0.0.1:" & port & "/"
        _listener.Prefixes.Add(BaseUrl)
        _services("mojeracun") = AddressOf New MojERacunStub().Handle
        _services("fina") = AddressOf New FinaStub().Handle
        _services("pondi") = AddressOf New PondiStub().Handle
        _services("dbinformatika") = AddressOf New DbInformatikaStub().Handle
        _services("porezna") = AddressOf New PoreznaStub().Handle
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim loopThread As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub AcceptLoop()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        End While
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        Dim response As StubResponse
        Try
            Dim request = StubRequest.FromContext(context.Request)
            Dim path = context.Request.Url.AbsolutePath.TrimStart("/"c)
            Dim slash = path.IndexOf("/"c)
            Dim service = If(slash < 0, path, path.Substring(0, slash))
            request.Path = If(slash < 0, "", path.Substring(slash + 1))
            If _services.ContainsKey(service) Then
                SyncLock _services(service).Target
                    response = _services(service)(request)
                End SyncLock
            Else
                response = StubResponse.Text(404, "unknown service " & service)
            End If
        Catch ex As Exception
            response = StubResponse.Text(500, ex.ToString())
        End Try
        Try
            Dim bytes = Encoding.UTF8.GetBytes(If(response.Body, ""))
            context.Response.StatusCode = response.Status
            context.Response.ContentType = response.ContentType
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>One request, read whole; Path is the part after the service's base.</summary>
Public Class StubRequest
    Public Property Method As String
    Public Property Path As String
    Public Property Query As NameValueCollection
    Public Property Headers As NameValueCollection
    Public Property Body As Byte()

    Public ReadOnly Property BodyText As String
        Get
            Return Encoding.UTF8.GetString(Body).TrimStart(ChrW(&HFEFF))
        End Get
    End Property

    Public Shared Function FromContext(request As HttpListenerRequest) As StubRequest
        Using ms As New MemoryStream()
            request.InputStream.CopyTo(ms)
            Return New StubRequest With {.Method = request.HttpMethod, .Query = request.QueryString,
                                         .Headers = request.Headers, .Body = ms.ToArray()}
        End Using
    End Function

    ''' <summary>The body as a JSON object; an empty or broken body gives an empty object.</summary>
    Public Function JsonBody() As JObject
        Try
            Return JObject.Parse(BodyText)
        Catch ex As Exception
            Return New JObject()
        End Try
    End Function
End Class

Public Class StubResponse
    Public Property Status As Integer = 200
    Public Property ContentType As String = "application/json; charset=utf-8"
    Public Property Body As String

    Public Shared Function Json(status As Integer, value As JToken) As StubResponse
        Return New StubResponse With {.Status = status, .Body = value.ToString(Newtonsoft.Json.Formatting.None)}
    End Function

    Public Shared Function Text(status As Integer, body As String, Optional contentType As String = "text/plain; charset=utf-8") As StubResponse
        Return New StubResponse With {.Status = status, .Body = body, .ContentType = contentType}
    End Function
End Class

''' <summary>The demo companies of participants.json; "registered" means listed there.</summary>
Public Module Participants
    Private _companies As List(Of JObject)

    Public ReadOnly Property Companies As List(Of JObject)
        Get
            If _companies Is Nothing Then
                Dim file = Path.Combine(AppContext.BaseDirectory, "participants.json")
                _companies = JObject.Parse(IO.File.ReadAllText(file))("companies").Cast(Of JObject)().ToList()
            End If
            Return _companies
        End Get
    End Property

    Public Function IsRegistered(oib As String) As Boolean
        Return Companies.Any(Function(c) CStr(c("oib")) = oib)
    End Function

    ''' <summary>The company whose credentials for the service (e.g. "pondi") have field = value.</summary>
    Public Function FindBy(service As String, field As String, value As String) As JObject
        Return Companies.FirstOrDefault(Function(c) c(service) IsNot Nothing AndAlso CStr(c(service)(field)) = value)
    End Function
End Module

''' <summary>The fields the stand-ins read from a UBL invoice or credit note.</summary>
Public Class UblDocument
    Public Property Xml As String
    Public Property RootName As String
    Public Property Number As String
    Public Property IssueDate As String
    Public Property SupplierOib As String
    Public Property BuyerOib As String
    Public Property Amount As Decimal

    ''' <summary>The year of the issue date (yyyy-MM-dd); "" when there is none.</summary>
    Public ReadOnly Property Year As String
        Get
            Return If(IssueDate, "").Split("-"c)(0)
        End Get
    End Property

    ''' <summary>Parses the document; throws when it is not well-formed XML.</summary>
    Public Shared Function Parse(xml As String) As UblDocument
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml.TrimStart(ChrW(&HFEFF)))
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        Dim root = doc.DocumentElement
        Dim read = Function(xpath As String) root.SelectSingleNode(xpath, ns)?.InnerText.Trim()
        Dim amount As Decimal
        Decimal.TryParse(read("cac:LegalMonetaryTotal/cbc:PayableAmount"), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, amount)
        Return New UblDocument With {
            .Xml = xml, .RootName = root.LocalName, .Number = read("cbc:ID"), .IssueDate = read("cbc:IssueDate"),
            .SupplierOib = read("cac:AccountingSupplierParty/cac:Party/cbc:EndpointID"),
            .BuyerOib = read("cac:AccountingCustomerParty/cac:Party/cbc:EndpointID"), .Amount = amount}
    End Function

    ''' <summary>
    ''' What the stand-ins give for a "visualization" or "PDF": rendering a PDF is not rebuilt, so
    ''' this is a plain-text rendering of the stored document.
    ''' </summary>
    Public Function RenderText() As String
        Return String.Join(vbLf, {RootName & " " & Number, "Datum: " & IssueDate,
            "Dobavljač: " & SupplierOib, "Kupac: " & BuyerOib,
            "Iznos: " & Amount.ToString("0.00", Globalization.CultureInfo.InvariantCulture),
            "(stand-in: plain-text rendering, not a PDF)"})
    End Function
End Class
