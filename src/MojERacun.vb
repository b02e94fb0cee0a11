' Wraps a remote e-invoice web service in one stateful client object. The caller sets the
' connection properties, then calls one operation at a time. Every operation runs the same path:
' it logs a header, resets the shared response and error fields, validates the mandatory settings
' and its own arguments, and builds a JSON body with the credentials plus its own fields. It then
' logs that body with the password masked, sends the request, stores the raw reply and judges
' success from a marker key in it. Results come back as the strings "True"/"False" (Check returns
' an integer code), with details left in ServiceResponseRaw and ErrorMessage, which the next call
' on the same instance overwrites.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography

''' <summary>
''' Main service class.
''' </summary>
Public Class MojERacun

    ''' <summary>
    ''' One logger per instance. Every operation writes its header line, the masked request, the raw
    ''' response and any error text through it, and the LogDirPath property reads and writes the
    ''' logger's directory rather than keeping a copy here.
    ''' </summary>
    Protected _logger As New Logger()
    ''' <summary>
    ''' Base address of the service. Each operation appends its relative path by plain string
    ''' concatenation, so the value needs its trailing slash. A base ending in '/' plus
    ''' 'apis/v2/send' forms a proper path; without the slash the segment is glued onto the last
    ''' part of the base path.
    ''' </summary>
    Protected _serviceUrl As String
    ''' <summary>
    ''' Declared as Integer, so the user name is written into every request body as a JSON number,
    ''' while the password, company and software identifiers go out as JSON strings.
    ''' </summary>
    Protected _userName As Integer
    ''' <summary>
    ''' Sent as given in each request body; only the copy of the body written to the log passes
    ''' through MaskPassword.
    ''' </summary>
    Protected _password As String
    ''' <summary>
    ''' Travels in every POST body next to the credentials; CheckMandatoryParams rejects an
    ''' operation when this is Nothing or empty.
    ''' </summary>
    Protected _companyId As String
    ''' <summary>
    ''' Sent with the credentials in every POST body and checked last by CheckMandatoryParams, after
    ''' the URL, user name, password and company.
    ''' </summary>
    Protected _softwareId As String
    ''' <summary>
    ''' Copied into WebRequest.Timeout, which counts milliseconds and bounds GetRequestStream and
    ''' GetResponse for each call; setting 30000 would allow 30 seconds. The value is read when each
    ''' request is created, so a change applies from the next operation.
    ''' </summary>
    Protected _requestTimeout As Integer = 100000 ' 100 seconds
    ''' <summary>
    ''' Body text of the last reply, whether it was a success or an error: the WebException handlers
    ''' of the fiscalization operations also store the server's error body here. CleanState empties
    ''' it at the start of each operation, so a failure before any reply leaves it as an empty
    ''' string.
    ''' </summary>
    Protected _serviceResponseRaw As String

    ' Error or warning messages
    Protected _errorMessage As String

    ' Default constructor initializes Security Protocol
    Public Sub New()
        ' ServicePointManager.SecurityProtocol is a process-wide setting, so constructing any
        ' instance switches every later connection the process opens to TLS 1.2, not only the
        ' requests made by this object.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Read by each operation at the moment it builds its address, so a new value takes effect on
    ''' the next call.
    ''' </summary>
    Public Property ServiceUrl() As String
        Get
            Return _serviceUrl
        End Get
        Set(ByVal value As String)
            _serviceUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Integer-typed, so only a numeric user name can be stored; whatever value it holds is
    ''' serialized as a JSON number.
    ''' </summary>
    Public Property UserName() As Integer
        Get
            Return _userName
        End Get
        Set(ByVal value As Integer)
            _userName = value
        End Set
    End Property

    ''' <summary>
    ''' Held in memory as given and placed in each request body; MaskPassword replaces it only in
    ''' the logged copy.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Public Property CompanyId() As String
        Get
            Return _companyId
        End Get
        Set(ByVal value As String)
            _companyId = value
        End Set
    End Property

    Public Property SoftwareId() As String
        Get
            Return _softwareId
        End Get
        Set(ByVal value As String)
            _softwareId = value
        End Set
    End Property

    ''' <summary>
    ''' The value is copied onto each new WebRequest, so changing it mid-call has no effect on a
    ''' request already created.
    ''' </summary>
    Public Property RequestTimeout() As Integer
        Get
            Return _requestTimeout
        End Get
        Set(ByVal value As Integer)
            _requestTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Set only inside the operations. After a call the caller reads the reply payload from here,
    ''' e.g. the invoice XML returned by Receive or the JSON list returned by the query methods.
    ''' </summary>
    Public ReadOnly Property ServiceResponseRaw() As String
        Get
            Return _serviceResponseRaw
        End Get
    End Property

    ''' <summary>
    ''' Forwards straight to the logger, so the directory lives only in _logger and there is no
    ''' separate field to keep in sync.
    ''' </summary>
    Public Property LogDirPath() As String
        Get
            Return _logger.LogDirPath
        End Get
        Set(ByVal value As String)
            _logger.LogDirPath = value
        End Set
    End Property

    ''' <summary>
    ''' Text of the last failure. CleanState sets it to an empty string and no success path writes
    ''' it, so after a successful call it is empty.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Jednostavna dijagnostička funkcija za testiranje .NET servisa.
    ''' </summary>
    ''' <param name="input">Argument.</param>
    ''' <returns>Prijateljski string.</returns>
    Public Function TestDotNet(input As String) As String

        ' Makes no network call and touches no shared state. A Nothing input concatenates as an
        ' empty string, giving "Hello ".
        Return "Hello " & input

    End Function

    ''' <summary>
    ''' Resets state of the API service e.g. for the next call.
    ''' </summary>
    Private Sub CleanState()

        ' Called near the start of every network operation, before any validation, so even an
        ' early validation failure leaves a fresh state: an empty raw response and an ErrorMessage
        ' that carries only the new error.
        _serviceResponseRaw = ""
        _errorMessage = ""
        ' The logger is handed empty URL and body values for both request and response, matching
        ' the two fields emptied above.
        _logger.LogRequestMessage("", "")
        _logger.LogResponseMessage("", "")

    End Sub

    ''' <summary>
    ''' Returns the request body for the log with the password hidden.
    ''' </summary>
    Private Function MaskPassword(postBody As JObject) As String

        ' The deep clone leaves the caller's postBody untouched, so the object still holds the
        ' real password after logging; the masking is applied only to the copy that is turned into
        ' log text.
        Dim logBody As JObject = CType(postBody.DeepClone(), JObject)
        Dim passwordProperty As JProperty = Nothing
        For Each prop As JProperty In logBody.Properties()
            ' Names are compared ignoring case, which lets the lowercase 'password' key used by
            ' eReporting be found as well as 'Password'. Only top-level properties are searched,
            ' and when several names match, the last one wins because passwordProperty is
            ' overwritten on each match.
            If String.Equals(prop.Name, "Password", StringComparison.OrdinalIgnoreCase) Then passwordProperty = prop
        Next
        ' Without a password property the clone is returned unchanged. Example:
        ' {"Username":5,"Password":"x"} is logged as {"Username":5,"Password":"***"}.
        If passwordProperty IsNot Nothing Then passwordProperty.Value = "***"
        ' JObject.ToString() produces indented JSON, the same layout as the postData text that is
        ' actually sent, so log and wire body line up apart from the mask.
        Return logBody.ToString()

    End Function

    ''' <summary>
    ''' Checks if all mandatory class parameters are populated.
    ''' </summary>
    Private Function CheckMandatoryParams()

        ' Service URL
        If String.IsNullOrEmpty(_serviceUrl) Then
            ' The checks run in a fixed order (URL, user name, password, company, software) and
            ' stop at the first failure, so only one message is reported even when several
            ' settings are empty. The function declares no return type, so it returns an Object
            ' holding a Boolean, which callers test with Not.
            _errorMessage = "GREŠKA: Neispravan URL!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Username
        If String.IsNullOrEmpty(_userName) Then
            _errorMessage = "GREŠKA: Neispravno korisničko ime!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Password
        If String.IsNullOrEmpty(_password) Then
            ' Each failure both stores the message for ErrorMessage and appends it to the log;
            ' every validation in the class follows this two-step pattern before returning.
            _errorMessage = "GREŠKA: Neispravna lozinka!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Company Id
        If String.IsNullOrEmpty(_companyId) Then
            _errorMessage = "GREŠKA: Neispravn ID kompanije!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Software Id
        If String.IsNullOrEmpty(_softwareId) Then
            _errorMessage = "GREŠKA: Neispravn ID programa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Reached only when every setting passed. On a False result callers return "False" (or 2
        ' in Check) without ever creating a web request.
        Return True

    End Function

    '--------------------------------------//---\\------------------------------------
    '--------------------------------------|ping|------------------------------------
    '--------------------------------------\___/------------------------------------

    ''' <summary>
    ''' This method is used to ensure the service availability for further operations.
    ''' </summary>
    ''' <returns>"True" or "False" in String format indicating service availability.</returns>
    Public Function Ping() As String
        ' Ping needs only the service URL: it sends no credentials and no body, so it can be used
        ' before the other properties are set. The address is built before validation; with an
        ' empty URL it is just the relative path, and the check below returns before it is used.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/Ping"

        _logger.AppendLogMessage("*** Ping")
        ' Clean current state
        CleanState()

        ' Check mandatory params
        If String.IsNullOrEmpty(_serviceUrl) Then
            _errorMessage = "GREŠKA: Neispravan URL!"
            _logger.AppendLogMessage(_errorMessage)
            ' Returning the Boolean False from a function declared As String yields the text
            ' "False"; the same conversion produces the "True" and "False" results of every
            ' string-returning operation in the class.
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        ' A GET carries no body; the content type is set anyway, and the timeout bounds how long
        ' GetResponse waits for the reply.
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "GET"
        webRequest.Timeout = _requestTimeout

        Try

            ' Logged with an empty body, matching the bodiless GET.
            _logger.LogRequestMessage(webServiceUrl, "")

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                ' For HTTP error statuses and timeouts GetResponse raises a WebException. Ping has
                ' no handler for it beyond the general one below, so an error body from the server
                ' is not read into ServiceResponseRaw.
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    ' The whole body is stored in the shared field before parsing, so
                    ' ServiceResponseRaw shows the reply even when the JSON parse that follows
                    ' fails.
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' A reply that is not a JSON object makes JObject.Parse throw, which also ends in the
            ' communication-error branch.
            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' The null-conditional gives Nothing when there is no Status property; VB compares
            ' Nothing like an empty string, so that case fails the test like any other value.
            ' Under the default binary comparison only the exact text 'ok' passes, so 'OK' does
            ' not.
            Dim serviceStatus As String = serviceResponseJson.SelectToken("Status")?.ToString()
            If serviceStatus = "ok" Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije potvrdio dostupnost servisa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As Exception
            ' Any exception, whether network, timeout or parse, ends here with one fixed message;
            ' the exception text is appended to the log separately and is not exposed through
            ' ErrorMessage.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '--------------------------------------//----\\--------------------------------
    '--------------------------------------| Send |--------------------------------
    '--------------------------------------\____/--------------------------------

    ''' <summary>
    ''' This method is used for submitting an e-invoice using the sender service wrapper. 
    ''' </summary>
    ''' <param name="eRacunXml">A string containing XML with a valid e-invoice.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function Send(eRacunXml As String) As String
        ' Unlike Ping, Send validates all mandatory settings. It posts the invoice XML as the JSON
        ' string property 'File', so the XML travels escaped inside the JSON body rather than as a
        ' raw XML body.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/send"

        _logger.AppendLogMessage("*** Send")
        ' Clean current state
        CleanState()

        ' Check mandatory params
        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' eRacun XML
        If String.IsNullOrEmpty(eRacunXml) Then
            ' Only emptiness is checked here; whether the XML is a valid invoice is left to the
            ' server, whose complaint comes back through the Messages lookup below.
            _errorMessage = "GREŠKA: Neispravan XML računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        ' Every operation except Ping posts a JSON body; the content type and timeout are set on
        ' the request before the body stream is opened.
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with access parameters
            Dim postBody As New JObject
            ' The body keys appear in the order of the Add calls: the four credential properties
            ' first, then the operation's own fields. The same four credentials open every POST
            ' body in the class.
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            postBody.Add(New JProperty("File", eRacunXml))

            ' postData is serialized before MaskPassword runs, so the text sent carries the real
            ' password while the log receives the masked clone.
            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            ' UTF-8 encoding turns non-ASCII characters in the XML or fields into multi-byte
            ' sequences, so byteArray.Length is the byte count and can exceed postData.Length;
            ' writing the array length, not the string length, keeps the body complete.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            ' The request stream must be written and closed before GetResponse, which sends the
            ' completed body and then waits for the reply.
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' A reply that is not a JSON object throws here and is reported as a communication
            ' error by the general handler.
            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' Success is decided only by the presence of a top-level 'ElectronicId' key; its value
            ' is not examined. ContainsKey matches the exact name, so a reply spelling it
            ' 'electronicId' would be treated as a failure here.
            If serviceResponseJson.ContainsKey("ElectronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio ElectronicId. Slanje e-računa nije uspjelo!"
                ' The JSONPath '$..Messages[0]' searches the reply at any depth for a Messages
                ' array and takes its first entry. For {"a":{"Messages":["m1","m2"]}} it yields
                ' "m1", so ErrorMessage becomes "GREŠKA: m1"; without such an entry the generic
                ' text set above stays.
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As Exception
            ' Send has no WebException branch, so an HTTP error status also lands here: the
            ' server's error body is not read and ServiceResponseRaw stays empty, unlike in the
            ' fiscalization operations further down.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-----------------------------------------------//---\\------------------------------------------------------
    '-----------------------------------------------|queryInbox|------------------------------------------------
    '-----------------------------------------------\___/------------------------------------------------------

    ''' <summary>
    ''' This method is used for obtaining a list of all e-invoices in inbox.
    ''' </summary>
    ''' <param name="filter">Filter parameter.</param>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="statusId">Status identifier.</param>
    ''' <param name="dateFrom">Date.</param>
    ''' <param name="dateTo">Date.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function QueryInbox(Optional filter As String = "",
                                Optional electronicId As String = "",
                                Optional statusId As String = "",
                                Optional dateFrom As String = "",
                                Optional dateTo As String = "") As String

        ' All five filters are optional. Each is added to the body only when non-empty, so omitted
        ' arguments are absent from the JSON rather than sent as empty strings, and a call with no
        ' arguments posts just the credentials.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/queryInbox"
        _logger.AppendLogMessage("*** QueryInbox")
        ' Clean current state
        CleanState()

        ' Check mandatory params
        If Not CheckMandatoryParams() Then
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with access parameters
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            ' Filter, ElectronicId and StatusId are passed through as JSON strings exactly as
            ' given, with no format check on this side.
            If Not String.IsNullOrEmpty(filter) Then postBody.Add(New JProperty("Filter", filter))
            If Not String.IsNullOrEmpty(electronicId) Then postBody.Add(New JProperty("ElectronicId", electronicId))
            If Not String.IsNullOrEmpty(statusId) Then postBody.Add(New JProperty("StatusId", statusId))
            If Not String.IsNullOrEmpty(dateFrom) Then
                ' Dates are accepted only in the exact form dd.MM.yyyy and re-emitted as
                ' yyyy-MM-dd, so day 07 and month 01 come out as yyyy-01-07. Single-digit forms
                ' such as 7.1. fail ParseExact with a FormatException, caught by the general
                ' handler below before any body is written. InvariantInfo keeps the parse
                ' independent of the machine's culture.
                Dim fromDate As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = fromDate.ToString("yyyy-MM-dd")
                ' 'From' and 'To' are the date keys of the v2 query endpoints; the fiscalization
                ' status operations further down use 'dateFrom' and 'dateTo' instead.
                postBody.Add(New JProperty("From", formattedDate))
            End If
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim toDate As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = toDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("To", formattedDate))
            End If

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            ' Same write-then-close order as Send: the request stream is closed before GetResponse
            ' sends the body.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' A list endpoint is expected to return a JSON array. When the server answers with an
            ' object instead, JArray.Parse throws a JsonReaderException, handled separately below
            ' so the server's own message can be recovered.
            Dim serviceResponseJson As JArray = JArray.Parse(_serviceResponseRaw)

            ' An empty array counts as success, meaning no matching invoices. Otherwise only the
            ' first element is inspected for an 'ElectronicId' key; later elements are not
            ' examined.
            If serviceResponseJson.Count = 0 OrElse TryCast(serviceResponseJson.First, JObject).ContainsKey("ElectronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio listu dolaznih računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex1 As JsonReaderException
            ' This branch covers any reply that is not a JSON array, most notably a JSON error
            ' object. The generic text is set first and replaced only if a Messages entry can be
            ' read.
            _errorMessage = "GREŠKA: Server nije vratio listu dolaznih računa!"

            Try
                ' The same raw text is parsed again, this time as an object. If it is not valid
                ' JSON at all, the inner catch swallows the error and the generic message stands.
                Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
            Catch exParse As Exception
                ' do nothing
            End Try
            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As Exception
            ' Other exceptions end here, including HTTP error statuses from GetResponse and date
            ' strings that fail ParseExact, all reported with the same communication message.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-----------------------------------------------//---\\------------------------------------------------------
    '-----------------------------------------------|queryOutbox|-----------------------------------------------
    '-----------------------------------------------\___/------------------------------------------------------

    ''' <summary>
    ''' This method is used for obtaining a list of all e-invoices in outbox.
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="statusId">Status identifier.</param>
    ''' <param name="invoiceYear">Invoice year.</param>
    ''' <param name="invoiceNumber">Invoice number.</param>
    ''' <param name="dateFrom">Date.</param>
    ''' <param name="dateTo">Date.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function QueryOutbox(Optional electronicId As String = "",
                                Optional statusId As String = "",
                                Optional invoiceYear As String = "",
                                Optional invoiceNumber As String = "",
                                Optional dateFrom As String = "",
                                Optional dateTo As String = "") As String

        ' Mirrors QueryInbox against the outbox endpoint, with InvoiceYear and InvoiceNumber
        ' filters in place of Filter; validation, body building and reply handling follow the same
        ' steps.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/queryOutbox"
        _logger.AppendLogMessage("*** QueryOutbox")
        CleanState()

        ' The mandatory settings are checked before the request object is created, so a missing
        ' setting never opens a connection.
        If Not CheckMandatoryParams() Then
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            If Not String.IsNullOrEmpty(electronicId) Then postBody.Add(New JProperty("ElectronicId", electronicId))
            If Not String.IsNullOrEmpty(statusId) Then postBody.Add(New JProperty("StatusId", statusId))
            ' InvoiceYear and InvoiceNumber are sent as JSON strings exactly as given; no numeric
            ' check is made on them here.
            If Not String.IsNullOrEmpty(invoiceYear) Then postBody.Add(New JProperty("InvoiceYear", invoiceYear))
            If Not String.IsNullOrEmpty(invoiceNumber) Then postBody.Add(New JProperty("InvoiceNumber", invoiceNumber))
            If Not String.IsNullOrEmpty(dateFrom) Then
                ' Same dd.MM.yyyy to yyyy-MM-dd conversion as in QueryInbox; a mismatched string
                ' ends in the general handler.
                Dim fromDate As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = fromDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("From", formattedDate))
            End If
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim toDate As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = toDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("To", formattedDate))
            End If

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' Same array test as QueryInbox: an empty list, or a first element carrying
            ' 'ElectronicId', counts as success.
            Dim serviceResponseJson As JArray = JArray.Parse(_serviceResponseRaw)

            If serviceResponseJson.Count = 0 OrElse TryCast(serviceResponseJson.First, JObject).ContainsKey("ElectronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio listu odlaznih računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex1 As JsonReaderException
            ' Same recovery as in QueryInbox: a non-array reply is re-read as an object to pick up
            ' its first Messages entry, with wording that names the outbox list.
            _errorMessage = "GREŠKA: Server nije vratio listu odlaznih računa!"

            Try
                Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
            Catch exParse As Exception
                ' do nothing
            End Try
            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\------------------------------------------------
    '-------------------------------------------|receive|------------------------------------------------
    '-------------------------------------------\___/------------------------------------------------

    ''' <summary>
    ''' This method is used for retrieving e-invoice single instance.
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function Receive(electronicId As String) As String

        ' Receive is the operation whose successful reply is XML rather than JSON: the invoice
        ' document itself, left in ServiceResponseRaw for the caller to read.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/receive"
        _logger.AppendLogMessage("*** Receive")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' Checked after the mandatory settings, so an empty ID is reported only once those are
        ' valid.
        If String.IsNullOrEmpty(electronicId) Then
            _errorMessage = "GREŠKA: Neispravan ElectronicId računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            ' The ID goes in the body here, unlike NotifyImport, which puts it in the URL path.
            postBody.Add(New JProperty("ElectronicId", electronicId))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get XML response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' The document is parsed only to prove the reply is well-formed XML; the parsed object
            ' is then discarded, and the result stays in ServiceResponseRaw.
            Dim eRacunXml = New XmlDocument
            eRacunXml.LoadXml(_serviceResponseRaw)

            Return True

        Catch ex1 As XmlException
            ' An XmlException means the body was not XML, which is how a JSON error reply shows up
            ' here; the handler then tries to read that reply's first Messages entry.
            _errorMessage = "GREŠKA: Server nije vratio e-račun za traženi ElectronicId!"
            Try
                Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
            Catch exParse As Exception
                ' do nothing
            End Try
            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As Exception
            ' HTTP error statuses and timeouts from GetResponse are not XmlExceptions, so they end
            ' here with the generic message and no error body.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-----------------------------------------------------//---\\--------------------------------------------------
    '-----------------------------------------------------|updateDokumentProcessStatus|-----------------------
    '-----------------------------------------------------\___/--------------------------------------------------

    ''' <summary>
    ''' This method is submitting the status of an e-invoice processing.
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="statusId">Status.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function UpdateDokumentProcessStatus(electronicId As String,
                                                statusId As String,
                                                Optional rejectReason As String = "") As String

        ' Both electronicId and statusId are required, while rejectReason is optional. The body
        ' always carries ElectronicId and StatusId, and carries RejectReason only when a non-empty
        ' reason is given.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/UpdateDokumentProcessStatus"
        _logger.AppendLogMessage("*** UpdateDokumentProcessStatus")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' The two identifiers are checked one after the other, so the ElectronicId message wins
        ' when both are empty.
        If String.IsNullOrEmpty(electronicId) Then
            _errorMessage = "GREŠKA: Neispravan ElectronicId računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(statusId) Then
            _errorMessage = "GREŠKA: Neispravan StatusId računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with update parameters
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            postBody.Add(New JProperty("ElectronicId", electronicId))
            postBody.Add(New JProperty("StatusId", statusId))
            ' Leaving rejectReason at its default "" omits the key entirely instead of sending an
            ' empty reason.
            If Not String.IsNullOrEmpty(rejectReason) Then postBody.Add(New JProperty("RejectReason", rejectReason))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Declared ahead of the Using blocks but assigned only after the reply has been read
            ' and logged.
            Dim serviceResponseJson As JObject

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            serviceResponseJson = JObject.Parse(_serviceResponseRaw)

            ' The success keys are checked in camel case, 'electronicId' and
            ' 'dokumentProcessStatus', and both must be present. Because ContainsKey is
            ' case-sensitive, the capitalised 'ElectronicId' that Send looks for would not match
            ' here.
            If serviceResponseJson.ContainsKey("electronicId") _
                AndAlso serviceResponseJson.ContainsKey("dokumentProcessStatus") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije potvrdio promjenu statusa!"
                ' Uses the same any-depth first-Messages lookup as Send to replace the generic
                ' text with the server's own reason.
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As Exception
            ' There is no JsonReaderException branch here: a non-JSON reply and an HTTP error both
            ' produce the generic communication message.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------------------------//---\\--------------------------------------------------------
    '-------------------------------------------------------------|queryInboxDocumentProcessStatus|-----------------------
    '-------------------------------------------------------------\___/--------------------------------------------------------


    ''' <summary>
    ''' This method are used for obtaining the status of the e-invoice processing for a request inbox.
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="statusId">Status identifier.</param>
    ''' <param name="invoiceYear">Optional) Invoice year.</param>
    ''' <param name="invoiceNumber">(Optional) Invoice number.</param>
    ''' <param name="dateFrom">Date.</param>
    ''' <param name="dateTo">Date.</param>
    ''' <param name="byUpdateDate">0 AS byUpdateDate, 1 AS byDokumentProcessStatusUpdateDate
    ''' True=byDokumentProcessStatusCreateDate</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function QueryDocumentProcessStatusInbox(Optional electronicId As String = "",
                                                        Optional statusId As String = "",
                                                        Optional invoiceYear As String = "",
                                                        Optional invoiceNumber As String = "",
                                                        Optional dateFrom As String = "",
                                                        Optional dateTo As String = "",
                                                        Optional byUpdateDate As Boolean = False) As String

        ' Uses the same filter handling as QueryOutbox, plus the ByUpdateDate switch that selects
        ' which date the From/To range applies to.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/queryDocumentProcessStatusInbox"
        _logger.AppendLogMessage("*** QueryDocumentProcessStatusInbox")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with access parameters
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            ' Each optional filter is added only when non-empty, so any combination, including
            ' none, can be sent.
            If Not String.IsNullOrEmpty(electronicId) Then postBody.Add(New JProperty("ElectronicId", electronicId))
            If Not String.IsNullOrEmpty(statusId) Then postBody.Add(New JProperty("StatusId", statusId))
            If Not String.IsNullOrEmpty(invoiceYear) Then postBody.Add(New JProperty("InvoiceYear", invoiceYear))
            If Not String.IsNullOrEmpty(invoiceNumber) Then postBody.Add(New JProperty("InvoiceNumber", invoiceNumber))
            If Not String.IsNullOrEmpty(dateFrom) Then
                ' Date filters follow the same dd.MM.yyyy to yyyy-MM-dd conversion as the other v2
                ' queries.
                Dim fromDate As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = fromDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("From", formattedDate))
            End If
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim toDate As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = toDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("To", formattedDate))
            End If
            ' ByUpdateDate is sent only when True, as JSON true; False is expressed by leaving the
            ' key out, so the server's default date basis applies.
            If byUpdateDate Then
                postBody.Add(New JProperty("ByUpdateDate", byUpdateDate))
            End If
            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' The reply is checked like the inbox list in QueryInbox, with an empty array or a
            ' first element carrying 'ElectronicId' treated as success, and the failure text
            ' reuses QueryInbox's wording.
            Dim serviceResponseJson As JArray = JArray.Parse(_serviceResponseRaw)

            If serviceResponseJson.Count = 0 OrElse TryCast(serviceResponseJson.First, JObject).ContainsKey("ElectronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio listu dolaznih računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex1 As JsonReaderException
            ' A JSON object instead of an array lands here, and its first Messages entry, if any,
            ' becomes the error text.
            _errorMessage = "GREŠKA: Server nije vratio listu dolaznih računa!"

            Try
                Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
            Catch exParse As Exception
                ' do nothing
            End Try
            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------------------------//---\\--------------------------------------------------------
    '-------------------------------------------------------------|queryOutboxDocumentProcessStatus|-----------------------
    '-------------------------------------------------------------\___/--------------------------------------------------------

    ''' <summary>
    ''' This method are used for obtaining the status of the e-invoice processing for a request outbox.
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="statusId">Status identifier.</param>
    ''' <param name="invoiceYear">(Optional) Invoice year.</param>
    ''' <param name="invoiceNumber">(Optional) Invoice number.</param>
    ''' <param name="dateFrom">Date.</param>
    ''' <param name="dateTo">Date.</param>
    ''' <param name="byUpdateDate">0 AS byUpdateDate
    ''' True=byDokumentProcessStatusCreateDate, 1 AS byDokumentProcessStatusUpdateDate</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function QueryDocumentProcessStatusOutbox(Optional electronicId As String = "",
                                                        Optional statusId As String = "",
                                                        Optional invoiceYear As String = "",
                                                        Optional invoiceNumber As String = "",
                                                        Optional dateFrom As String = "",
                                                        Optional dateTo As String = "",
                                                        Optional byUpdateDate As Boolean = False) As String

        ' Outbox counterpart of QueryDocumentProcessStatusInbox; only the endpoint and the wording
        ' of the failure message differ.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/queryDocumentProcessStatusOutbox"
        _logger.AppendLogMessage("*** QueryDocumentProcessStatusOutbox")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with access parameters
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            If Not String.IsNullOrEmpty(electronicId) Then postBody.Add(New JProperty("ElectronicId", electronicId))
            If Not String.IsNullOrEmpty(statusId) Then postBody.Add(New JProperty("StatusId", statusId))
            If Not String.IsNullOrEmpty(invoiceYear) Then postBody.Add(New JProperty("InvoiceYear", invoiceYear))
            If Not String.IsNullOrEmpty(invoiceNumber) Then postBody.Add(New JProperty("InvoiceNumber", invoiceNumber))
            If Not String.IsNullOrEmpty(dateFrom) Then
                Dim fromDate As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = fromDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("From", formattedDate))
            End If
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim toDate As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = toDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("To", formattedDate))
            End If
            ' As in the inbox variant, the flag appears in the body only when True.
            If byUpdateDate Then
                postBody.Add(New JProperty("ByUpdateDate", byUpdateDate))
            End If
            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' Same array rule: an empty list or a first element with 'ElectronicId' means success.
            Dim serviceResponseJson As JArray = JArray.Parse(_serviceResponseRaw)

            If serviceResponseJson.Count = 0 OrElse TryCast(serviceResponseJson.First, JObject).ContainsKey("ElectronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio listu odlaznih računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex1 As JsonReaderException
            ' Non-array replies are re-read as an object here to recover the server's first
            ' Messages entry.
            _errorMessage = "GREŠKA: Server nije vratio listu odlaznih računa!"
            Try
                Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
            Catch exParse As Exception
                ' do nothing
            End Try
            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\------------------------------------------------
    '-------------------------------------------|notifyImport|------------------------------------------------
    '-------------------------------------------\___/------------------------------------------------

    ''' <summary>
    ''' This method is used for import notification (from non-sender service wrapper).
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function NotifyImport(electronicId As String) As String

        ' The electronicId is appended as a URL path segment rather than placed in the body. It is
        ' concatenated as given, so it must already be usable as a path segment.
        Dim webServiceUrl As String = _serviceUrl & "apis/v2/notifyimport" & "/" & electronicId
        _logger.AppendLogMessage("*** NotifyImport")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' The address above is built before this check; when the ID is empty the method returns
        ' before any request exists, so that partial address goes unused.
        If String.IsNullOrEmpty(electronicId) Then
            _errorMessage = "GREŠKA: Neispravan ElectronicId računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' The body carries only the four credential properties; the invoice is identified
            ' solely by the path.
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' AndAlso makes sure GetValue is reached only when Status exists. The returned token
            ' is compared with 'ok' through string conversion, so only that exact value passes.
            If serviceResponseJson.ContainsKey("Status") AndAlso serviceResponseJson.GetValue("Status") = "ok" Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio potvrdu uvoza računa!"
                ' When the confirmation is missing, the server's first Messages entry, found at
                ' any depth, replaces the generic import message.
                If Not String.IsNullOrEmpty(serviceResponseJson.SelectToken("$..Messages[0]")) Then
                    _errorMessage = "GREŠKA: " + serviceResponseJson.SelectToken("$..Messages[0]").ToString()
                End If
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\------------------------------------------------
    '-------------------------------------------|markPaid|------------------------------------------------
    '-------------------------------------------\___/------------------------------------------------

    ''' <summary>
    ''' This method is used for marking the invoice as paid (installments not supported).
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="paymentDate">Payment date in format dd.MM.yyyy.</param>
    ''' <param name="paymentAmount">Payment amount.</param>
    ''' <param name="paymentMethod">Payment method.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function MarkPaid(electronicId As String,
                            paymentDate As String,
                            paymentAmount As Double,
                            paymentMethod As String) As String

        ' The fiscalization operations use the 'api/fiscalization/' path family instead of
        ' 'apis/v2/', read server errors from a top-level 'message' property, and have a
        ' WebException branch that captures the error body.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/markPaid"
        _logger.AppendLogMessage("*** MarkPaid")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        If String.IsNullOrEmpty(electronicId) Then
            _errorMessage = "GREŠKA: Neispravan ElectronicId računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Only emptiness is checked here; the dd.MM.yyyy format is enforced later by ParseExact
        ' inside the Try.
        If String.IsNullOrEmpty(paymentDate) Then
            _errorMessage = "GREŠKA: Neispravan datum plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(paymentAmount) Then
            _errorMessage = "GREŠKA: Neispravan iznos plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(paymentMethod) Then
            _errorMessage = "GREŠKA: Neispravan metoda plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            postBody.Add(New JProperty("ElectronicId", electronicId))
            ' PaymentDate is converted to yyyy-MM-dd like the query filters. A string that does
            ' not match dd.MM.yyyy raises a FormatException, reported by the general handler as a
            ' communication error.
            Dim parsedDate As Date = Date.ParseExact(paymentDate, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim formattedDate As String = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("PaymentDate", formattedDate))
            ' paymentAmount is a Double, so it is written as a JSON number: 125.5 appears as 125.5
            ' in the body. MarkPaidWithoutElectronicID takes the amount as a string and sends it
            ' as a JSON string.
            postBody.Add(New JProperty("PaymentAmount", paymentAmount))
            postBody.Add(New JProperty("PaymentMethod", paymentMethod))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' Success requires a camel-case 'electronicId' key in the reply; its value is not
            ' checked.
            If serviceResponseJson.ContainsKey("electronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio potvrdu plaćanja računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            ' A WebException with a Response means the server answered with an HTTP error status.
            ' Its body is read into ServiceResponseRaw and logged, so callers can inspect the
            ' server's error payload. Without a Response, as after a timeout or a failed
            ' connection, only the generic text is kept.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If ex.Response IsNot Nothing Then
                ' The Using blocks dispose the error response and its reader even if reading
                ' fails, releasing the underlying connection.
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    ' The error text here comes from a top-level 'message' key, not from the
                    ' Messages array used by the v2 endpoints. If the key is missing, GetValue
                    ' returns Nothing and ToString throws; the inner catch absorbs that, and the
                    ' generic text remains.
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            ' The exception text is logged after the user-facing message; ErrorMessage itself
            ' never contains it.
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\-------------------------------
    '------------------------------------MarkPaidWithoutElectronicID-----------
    '-------------------------------------------\___/-------------------------------

    ''' <summary>
    ''' This method is used for marking the invoice as paid (installments not supported).
    ''' </summary>
    ''' <param name="dateOfFiscalization">Datum fiskalizacije.</param>
    ''' <param name="internalMark">Interna oznaka.</param>        
    ''' <param name="issueDate">Invoice document issue date.</param>
    ''' <param name="senderIdentifierValue">Invoice sender identifier value.</param>
    ''' <param name="recipientIdentifierValue">Invoice recipient identifier value.</param>
    ''' <param name="paymentDate">Datum plaćanja.</param>
    ''' <param name="paymentAmount">Iznos plaćanja.</param>
    ''' <param name="paymentMethod">Payment method.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function MarkPaidWithoutElectronicID(dateOfFiscalization As String,
                                                internalMark As String,
                                                issueDate As String,
                                                senderIdentifierValue As String,
                                                recipientIdentifierValue As String,
                                                paymentDate As String,
                                                paymentAmount As String,
                                                paymentMethod As String) As String

        ' Identifies the invoice by fiscalization date, internal mark, issue date and the sender
        ' and recipient identifiers instead of by an electronic ID. All eight arguments are
        ' strings and all are required.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/markPaidWithoutElectronicID"
        _logger.AppendLogMessage("*** MarkPaidWithoutElectronicID")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' The arguments are validated in declaration order, each check returning at the first
        ' empty value with its own message.
        If String.IsNullOrEmpty(dateOfFiscalization) Then
            _errorMessage = "GREŠKA: Neispravan datum fiskalizacije računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(internalMark) Then
            _errorMessage = "GREŠKA: Neispravna oznaka računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(issueDate) Then
            _errorMessage = "GREŠKA: Neispravan datum izdavanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(senderIdentifierValue) Then
            _errorMessage = "GREŠKA: Neispravan OIB pošiljatelja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(recipientIdentifierValue) Then
            _errorMessage = "GREŠKA: Neispravan OIB primatelja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(paymentDate) Then
            _errorMessage = "GREŠKA: Neispravan datum plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(paymentAmount) Then
            _errorMessage = "GREŠKA: Neispravan iznos plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(paymentMethod) Then
            _errorMessage = "GREŠKA: Neispravan metoda plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            ' Three dates go through the dd.MM.yyyy to yyyy-MM-dd conversion. The key
            ' 'dateOfFiscalization' starts lower-case while the others are capitalised, and all
            ' key names are sent exactly as written here.
            Dim parsedDate As Date = Date.ParseExact(dateOfFiscalization, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim formattedDate As String = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("dateOfFiscalization", formattedDate))
            postBody.Add(New JProperty("InternalMark", internalMark))
            ' parsedDate and formattedDate are reused for each date. Every reassignment must
            ' come before the Add that reads it, or the previous date would be sent.
            parsedDate = Date.ParseExact(issueDate, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            formattedDate = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("IssueDate", formattedDate))
            ' The sender and recipient identifiers are passed through as strings without format
            ' checks on this side.
            postBody.Add(New JProperty("SenderIdentifierValue", senderIdentifierValue))
            postBody.Add(New JProperty("RecipientIdentifierValue", recipientIdentifierValue))
            parsedDate = Date.ParseExact(paymentDate, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            formattedDate = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("PaymentDate", formattedDate))
            ' paymentAmount is sent as a JSON string, exactly as the caller formatted it,
            ' including its decimal separator.
            postBody.Add(New JProperty("PaymentAmount", paymentAmount))
            postBody.Add(New JProperty("PaymentMethod", paymentMethod))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' Success here is signalled by an 'encodedXml' key in the reply rather than by an
            ' electronic ID.
            If serviceResponseJson.ContainsKey("encodedXml") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio potvrdu plaćanja računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            ' As in MarkPaid, an HTTP error body is captured into ServiceResponseRaw and its
            ' 'message' value, when present, becomes the error text.
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '--------------------------------------------//---\\--------------------------------------------------
    '------------------------------------------Reject------------------------------------------------
    '-------------------------------------------\___/--------------------------------------------------

    ''' <summary>
    ''' This method is used for rejecting the invoice (shortform).
    ''' </summary>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="rejectionDate">Rejection date in format dd.MM.yyyy.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function Reject(electronicId As String,
                           rejectionDate As String,
                           rejectionReasonType As String,
                           RejectionDescription As String
                           ) As String

        ' Rejects an invoice by electronic ID, with a rejection date, a reason type and a
        ' description, all required.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/reject"
        _logger.AppendLogMessage("*** Reject")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        If String.IsNullOrEmpty(electronicId) Then
            _errorMessage = "GREŠKA: Neispravan ElectronicId računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Only emptiness is checked; the date format is enforced by ParseExact inside the Try.
        If String.IsNullOrEmpty(rejectionDate) Then
            _errorMessage = "GREŠKA: Neispravan datum odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(rejectionReasonType) Then
            _errorMessage = "GREŠKA: Neispravan tip odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' The capitalised parameter RejectionDescription maps to the 'RejectionDescription' body
        ' key, whereas RejectWithoutElectronicID sends its description as
        ' 'RejectionReasonDescription'.
        If String.IsNullOrEmpty(RejectionDescription) Then
            _errorMessage = "GREŠKA: Neispravan opis odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            postBody.Add(New JProperty("ElectronicId", electronicId))
            ' The rejection date is converted from dd.MM.yyyy to yyyy-MM-dd before it is added; a
            ' mismatch ends in the general handler.
            Dim parsedDate As Date = Date.ParseExact(rejectionDate, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim formattedDate As String = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("RejectionDate", formattedDate))
            postBody.Add(New JProperty("RejectionReasonType", rejectionReasonType))
            postBody.Add(New JProperty("RejectionDescription", RejectionDescription))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' Success uses the same camel-case 'electronicId' key as MarkPaid.
            If serviceResponseJson.ContainsKey("electronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio potvrdu odbijanja računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            ' An error status from the server brings its body here; it is stored, logged and
            ' searched for a 'message' value.
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '------------------------------------------------------//---\\----------------------------------------
    ' ----------------------------------------------RejectWithoutElectronicID-----------------------
    '------------------------------------------------------\__/-----------------------------------------

    ''' <summary>
    ''' This method is used for rejecting the invoice without electronicId.
    ''' A fiscal process invisible to the customer, which is initiated in periodic submission of aggregated eReports, 
    ''' when there is no response to the invoice (approve/reject) status after 8 calendar days.
    ''' The B2C sender invoice changes status from 'In progress' to 'Rejected' with rejection reason IsPaid title
    ''' and reason description "Status invoice unknown" + period-end date of an eReport.
    ''' </summary>
    ''' <param name="dateOfFiscalization">Datum fiskalizacije.</param>
    ''' <param name="internalMark">Interna oznaka.</param>
    ''' <param name="issueDate">Datum izdavanja.</param>
    ''' <param name="senderIdentifierValue">Oib Ponitelj.</param>
    ''' <param name="recipientIdentifierValue">Oib Primatelj.</param>
    ''' <param name="rejectionDate">Datum odbijanja.</param>     
    ''' <param name="rejectionReasonType">Razlog odbijanja.</param>
    ''' <param name="rejectionReasonDescription">Opis razloga odbijanja.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function RejectWithoutElectronicID(dateOfFiscalization As String,
                                                internalMark As String,
                                                issueDate As String,
                                                senderIdentifierValue As String,
                                                recipientIdentifierValue As String,
                                                rejectionDate As String,
                                                rejectionReasonType As String,
                                                rejectionReasonDescription As String) As String

        ' Uses the same identifying fields as MarkPaidWithoutElectronicID, with rejection date,
        ' reason type and description in place of the payment fields; success again means an
        ' 'encodedXml' key in the reply.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/rejectWithoutElectronicId"
        _logger.AppendLogMessage("*** RejectWithoutElectronicId")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' Eight separate emptiness checks, in declaration order, each ending the call with its own
        ' message before a request exists.
        If String.IsNullOrEmpty(dateOfFiscalization) Then
            _errorMessage = "GREŠKA: Neispravan datum fiskalizacije računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(internalMark) Then
            _errorMessage = "GREŠKA: Neispravna oznaka računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(issueDate) Then
            _errorMessage = "GREŠKA: Neispravan datum izdavanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(senderIdentifierValue) Then
            _errorMessage = "GREŠKA: Neispravan OIB pošiljatelja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(recipientIdentifierValue) Then
            _errorMessage = "GREŠKA: Neispravan OIB primatelja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(rejectionDate) Then
            _errorMessage = "GREŠKA: Neispravan datum odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(rejectionReasonType) Then
            _errorMessage = "GREŠKA: Neispravan tip odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(rejectionReasonDescription) Then
            _errorMessage = "GREŠKA: Neispravan opis odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            ' Three dates are converted in turn through the shared parsedDate and formattedDate
            ' variables, each reassignment placed before the Add that reads it.
            Dim parsedDate As Date = Date.ParseExact(dateOfFiscalization, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim formattedDate As String = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("dateOfFiscalization", formattedDate))
            postBody.Add(New JProperty("InternalMark", internalMark))
            parsedDate = Date.ParseExact(issueDate, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            formattedDate = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("IssueDate", formattedDate))
            postBody.Add(New JProperty("SenderIdentifierValue", senderIdentifierValue))
            postBody.Add(New JProperty("RecipientIdentifierValue", recipientIdentifierValue))
            parsedDate = Date.ParseExact(rejectionDate, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
            formattedDate = parsedDate.ToString("yyyy-MM-dd")
            postBody.Add(New JProperty("RejectionDate", formattedDate))
            postBody.Add(New JProperty("RejectionReasonType", rejectionReasonType))
            ' The description goes out under 'RejectionReasonDescription', differing from the
            ' 'RejectionDescription' key that Reject uses.
            postBody.Add(New JProperty("RejectionReasonDescription", rejectionReasonDescription))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' As in MarkPaidWithoutElectronicID, only the presence of 'encodedXml' is tested.
            If serviceResponseJson.ContainsKey("encodedXml") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio potvrdu odbijanja računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            ' Error bodies from HTTP failures are captured and their 'message' value, when
            ' readable, replaces the generic text.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\-------------------------------
    '-----------------------------------------------------------eReporting-----------
    '-------------------------------------------\___/-------------------------------

    ''' <summary>
    ''' This method is used for reporting e-invoices where sending or receiving through MojE-Racun is not available.
    ''' </summary>
    ''' <param name="xmlInvoice">E-invoice xml.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function eReporting(xmlInvoice As String) As String

        ' Posts an invoice XML like Send does, but to the fiscalization endpoint and with every
        ' body key in lower camel case.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/eReporting"
        _logger.AppendLogMessage("*** EReporting")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        ' Only emptiness is checked; the XML content is left to the server to judge.
        If String.IsNullOrEmpty(xmlInvoice) Then
            _errorMessage = "GREŠKA: Neispravan XML računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            ' The lowercase 'password' key is still masked in the log, because MaskPassword
            ' compares property names without regard to case.
            postBody.Add(New JProperty("username", _userName))
            postBody.Add(New JProperty("password", _password))
            postBody.Add(New JProperty("companyId", _companyId))
            postBody.Add(New JProperty("softwareId", _softwareId))
            postBody.Add(New JProperty("file", xmlInvoice))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            Dim serviceResponseJson As JObject = JObject.Parse(_serviceResponseRaw)

            ' Although the request uses lower-case keys, success is tested with the capitalised
            ' 'ElectronicId'.
            If serviceResponseJson.ContainsKey("ElectronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio potvrdu prijave računa!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            ' Error bodies are read and logged here, and a top-level 'message' becomes the error
            ' text when present.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\-------------------------------
    '-----------------------------------------------------------Check----------------
    '-------------------------------------------\___/-------------------------------

    ''' <summary>
    ''' This method is used for checking the identity of an eight-digit DIC (VAT Identifier Number).
    ''' </summary>
    ''' <param name="identifierType">Identifikator TIP.</param>
    ''' <param name="identifierValue">Identifikator.</param>
    ''' <returns>Fiskalizacija status 0 - active (continue in the communication with the service), 1 - inactive (stop the communication with the service), 2 - error (something wrong).</returns>
    Public Function Check(identifierType As String,
                          identifierValue As String) As Integer

        ' Check returns an Integer status instead of "True"/"False": 0 when the service answers
        ' with HTTP 200, and 2 for any validation failure, unexpected status or exception.
        Dim webServiceUrl As String = _serviceUrl & "api/mps/check"
        _logger.AppendLogMessage("*** Check")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return 2
        End If

        ' Identifikator tipa
        If String.IsNullOrEmpty(identifierType) Then
            _errorMessage = "GREŠKA: Neispravan tip identifikatora!"
            _logger.AppendLogMessage(_errorMessage)
            Return 2
        End If

        ' Identifikator
        If String.IsNullOrEmpty(identifierValue) Then
            _errorMessage = "GREŠKA: Neispravan identifikator!"
            _logger.AppendLogMessage(_errorMessage)
            Return 2
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))
            ' IdentifierType and IdentifierValue are sent as given, after the credentials.
            postBody.Add(New JProperty("IdentifierType", identifierType))
            postBody.Add(New JProperty("IdentifierValue", identifierValue))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                ' Only the status code is examined; the body is never read, so ServiceResponseRaw
                ' stays empty on success. Because GetResponse throws for error statuses, the Else
                ' branch sees only other non-error codes; a 204 No Content, for example, gives 2.
                If CType(webResponse, HttpWebResponse).StatusCode = HttpStatusCode.OK Then
                    Return 0
                Else
                    _errorMessage = "GREŠKA: Server nije vratio očekivani odgovor!"
                    _logger.AppendLogMessage(_errorMessage)
                    Return 2
                End If
            End Using

        Catch ex As WebException
            ' Error statuses arrive here; the error body is stored, logged and mined for a
            ' 'message' value before returning 2.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            ' Every failure path in Check returns 2, whatever the cause.
            Return 2
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return 2
        End Try
    End Function

    '-------------------------------------------//---\\-------------------------------
    '-----------------------------------------------------------StatusInbox----------
    '-------------------------------------------\___/-------------------------------

    ''' <summary>
    ''' This method is used for requesting eInvoice Status for inbox.
    ''' </summary>
    ''' <param name="messageType">Type of message.</param>
    ''' <param name="dateFrom">Date.</param>
    ''' <param name="dateTo">Date.</param>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="status">Status.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function StatusInbox(Optional messageType As String = "",
                                Optional dateFrom As String = "",
                                Optional dateTo As String = "",
                                Optional electronicId As String = "",
                                Optional status As String = "") As String

        ' Queries fiscalization status for the inbox. Every filter is optional, and an empty
        ' filter set still posts the credentials.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/StatusInbox"
        _logger.AppendLogMessage("*** StatusInbox")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with access parameters
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            ' This endpoint uses lower-case keys (messageType, dateFrom, dateTo, electronicId,
            ' status), unlike the capitalised keys of the v2 queries.
            If Not String.IsNullOrEmpty(messageType) Then postBody.Add(New JProperty("messageType", messageType))
            If Not String.IsNullOrEmpty(dateFrom) Then
                ' Same strict dd.MM.yyyy input and yyyy-MM-dd output as the other date filters.
                Dim fromDate As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = fromDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("dateFrom", formattedDate))
            End If
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim toDate As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = toDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("dateTo", formattedDate))
            End If
            If Not String.IsNullOrEmpty(electronicId) Then postBody.Add(New JProperty("electronicId", electronicId))
            If Not String.IsNullOrEmpty(status) Then postBody.Add(New JProperty("status", status))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            ' Declared before the Using blocks and assigned only after the raw reply has been
            ' stored and logged.
            Dim serviceResponseJson As JArray

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' There is no JsonReaderException branch here: a non-array reply falls to the general
            ' handler with the communication message, while HTTP error bodies are handled by the
            ' WebException branch.
            serviceResponseJson = JArray.Parse(_serviceResponseRaw)

            ' The success test looks for lower-case 'electronicId' in the first element only; an
            ' empty array passes.
            If serviceResponseJson.Count = 0 OrElse TryCast(serviceResponseJson.First, JObject).ContainsKey("electronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio status fiskalizacije!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    ' This serviceResponseJson is a separate variable from the JArray declared
                    ' inside Try. The Catch block has its own scope, so the name can be reused
                    ' here with a different type.
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    '-------------------------------------------//---\\-------------------------------
    '-----------------------------------------------------------StatusOutbox----------
    '-------------------------------------------\___/-------------------------------

    ''' <summary>
    ''' This method is used for requesting eInvoice Status for outbox.
    ''' </summary>
    ''' <param name="messageType">Type of message.</param>
    ''' <param name="dateFrom">Date.</param>
    ''' <param name="dateTo">Date.</param>
    ''' <param name="electronicId">Electronic identifier.</param>
    ''' <param name="status">Status.</param>
    ''' <returns>"True" or "False" in String format indicating whether the operation was performed successfully.</returns>
    Public Function StatusOutbox(Optional messageType As String = "",
                                Optional dateFrom As String = "",
                                Optional dateTo As String = "",
                                Optional electronicId As String = "",
                                Optional status As String = "") As String

        ' Outbox twin of StatusInbox: request keys, success test and error handling are identical,
        ' and only the endpoint differs.
        Dim webServiceUrl As String = _serviceUrl & "api/fiscalization/StatusOutbox"
        _logger.AppendLogMessage("*** StatusOutbox")
        CleanState()

        If Not CheckMandatoryParams() Then
            Return False
        End If

        Dim webRequest As WebRequest = WebRequest.Create(webServiceUrl)
        webRequest.ContentType = "application/json; charset:utf-8"
        webRequest.Method = "POST"
        webRequest.Timeout = _requestTimeout

        Try

            ' Send web request with access parameters
            Dim postBody As New JObject
            postBody.Add(New JProperty("Username", _userName))
            postBody.Add(New JProperty("Password", _password))
            postBody.Add(New JProperty("CompanyId", _companyId))
            postBody.Add(New JProperty("SoftwareId", _softwareId))

            ' Lower-case filter keys, each added only when its argument is non-empty.
            If Not String.IsNullOrEmpty(messageType) Then postBody.Add(New JProperty("messageType", messageType))
            If Not String.IsNullOrEmpty(dateFrom) Then
                Dim fromDate As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = fromDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("dateFrom", formattedDate))
            End If
            If Not String.IsNullOrEmpty(dateTo) Then
                Dim toDate As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", Globalization.DateTimeFormatInfo.InvariantInfo)
                Dim formattedDate As String = toDate.ToString("yyyy-MM-dd")
                postBody.Add(New JProperty("dateTo", formattedDate))
            End If
            If Not String.IsNullOrEmpty(electronicId) Then postBody.Add(New JProperty("electronicId", electronicId))
            If Not String.IsNullOrEmpty(status) Then postBody.Add(New JProperty("status", status))

            Dim postData As String = postBody.ToString()
            _logger.LogRequestMessage(webServiceUrl, MaskPassword(postBody))

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            Dim stream As Stream = webRequest.GetRequestStream
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()

            Dim serviceResponseJson As JArray

            ' Send web request and get response stream
            Using webResponse As WebResponse = webRequest.GetResponse
                Using sr = New StreamReader(webResponse.GetResponseStream)
                    _serviceResponseRaw = sr.ReadToEnd()
                End Using
            End Using

            _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

            ' A reply that is not an array throws here and is reported by the general handler
            ' rather than by a dedicated branch.
            serviceResponseJson = JArray.Parse(_serviceResponseRaw)

            ' An empty array, or a first element carrying lower-case 'electronicId', means
            ' success.
            If serviceResponseJson.Count = 0 OrElse TryCast(serviceResponseJson.First, JObject).ContainsKey("electronicId") Then
                Return True
            Else
                _errorMessage = "GREŠKA: Server nije vratio status fiskalizacije!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End If

        Catch ex As WebException
            ' HTTP error bodies are captured into ServiceResponseRaw and their 'message' value, if
            ' readable, becomes the error text.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If ex.Response IsNot Nothing Then
                Using errorResponse As System.Net.WebResponse = ex.Response
                    Using reader = New StreamReader(errorResponse.GetResponseStream)
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using
                _logger.LogResponseMessage(webServiceUrl, _serviceResponseRaw)

                Try
                    Dim serviceResponseJson = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " + serviceResponseJson.GetValue("message").ToString()
                Catch exParse As Exception
                    ' do nothing
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

End Class
