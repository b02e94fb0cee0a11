' Wraps a JSON-over-HTTPS document service reached under ServiceUrl. Each public method builds one
' api/v2 URL, checks its arguments, and sends a single GET or POST with the API key in the
' Authorization header. It then reports the outcome as a Boolean, except Check, which returns 0, 1
' or 2. Every call first runs CleanState and CheckMandatoryParams, so ServiceUrl and ApiKey must
' be set beforehand, and ErrorMessage and ServiceResponseRaw describe only the most recent call.
' Success is judged by one expected key or status code, while the reply text stays in
' ServiceResponseRaw for the caller to parse. Failures caught in the Try blocks become False with
' a prefixed message written through the shared logger.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Per-call results live in protected fields that every public method overwrites, so one instance
''' can serve only one call at a time; none of the methods is Overridable, though subclasses can
''' reach the same fields, including the logger.
''' </summary>
Public Class Pondi
    ' Logging
    Protected _logger As New Logger
    ' Mandatory params
    Protected _serviceUrl As String
    ''' <summary>
    ''' Sent verbatim as the Authorization header value on every request, with no scheme word in
    ''' front; CheckMandatoryParams requires it to be non-empty but does not inspect its form.
    ''' </summary>
    Protected _apiKey As String
    ' Connection values
    Protected _requestTimeout As Integer = 100000
    ' Service communication values
    Protected _serviceResponseRaw As String
    ''' <summary>
    ''' Like _serviceResponseRaw, it is reset to empty by CleanState at the start of each call.
    ''' After a True result (or a Check result of 0 or 1) it is still empty; after a failure it
    ''' holds the message the caller should show.
    ''' </summary>
    Protected _errorMessage As String

    Public Sub New()
        ' ServicePointManager is static, so constructing any instance replaces the process-wide
        ' protocol setting with TLS 1.2 alone, and this also applies to every other HTTP
        ' connection the process opens afterwards.
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Read afresh by each call when it builds its request URL, so a change affects the next call
    ''' only. CheckMandatoryParams tests it only for null or empty, so a malformed value surfaces as
    ''' an exception from WebRequest.Create, which sits outside each method's Try block and so
    ''' reaches the caller.
    ''' </summary>
    Public Property ServiceUrl As String
        Get
            Return _serviceUrl
        End Get
        Set(value As String)
            _serviceUrl = value
        End Set
    End Property

    Public Property ApiKey As String
        Get
            Return _apiKey
        End Get
        Set(value As String)
            _apiKey = value
        End Set
    End Property

    ''' <summary>
    ''' Copied into WebRequest.Timeout, which counts milliseconds, so the default of 100000 lets a
    ''' call wait 100 seconds. It is read when each request is built, so a new value applies from
    ''' the next call on.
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
    ''' Holds the full body of the last reply, whether it came with a success or an error status.
    ''' The methods parse it only to test one key and then discard the parsed object, so callers
    ''' parse this text themselves to use the returned data. It stays empty when a call stops before
    ''' sending, and after a successful Paid, PaidWithoutId, Rejected or RejectedWithoutId, which
    ''' check only the status code.
    ''' </summary>
    Public ReadOnly Property ServiceResponseRaw As String
        Get
            Return _serviceResponseRaw
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the logger; this class keeps no copy of the path.
    ''' </summary>
    Public Property LogDirPath As String
        Get
            Return _logger.LogDirPath
        End Get
        Set(ByVal value As String)
            _logger.LogDirPath = value
        End Set
    End Property

    ''' <summary>
    ''' Empty after any call that succeeded; otherwise it holds the prefixed text set on the failing
    ''' branch, which may be the server's own error value rather than a fixed message.
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Called by every public method right after its marker line, so a previous call's reply or
    ''' error never shows through on the next one. It also hands empty strings to both logger calls
    ''' before any new request is recorded.
    ''' </summary>
    Private Sub CleanState()
        _serviceResponseRaw = ""
        _errorMessage = ""
        _logger.LogRequestMessage("", "")
        _logger.LogResponseMessage("", "")
    End Sub

    ''' <summary>
    ''' Declared without As, so it returns an Object holding a Boolean, and callers apply Not to
    ''' that Object. ServiceUrl is checked before ApiKey, so when both are empty only the URL
    ''' message is reported and logged.
    ''' </summary>
    Private Function CheckMandatoryParams()
        If (String.IsNullOrEmpty(_serviceUrl)) Then
            _errorMessage = "GREŠKA: Neispravan URL!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If (String.IsNullOrEmpty(_apiKey)) Then
            _errorMessage = "GREŠKA: Neispravn API KEY!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Return True
    End Function

    ' SERVICE FUNCTIONS
    Public Function Ping() As Boolean
        ' The path is joined without a separator, so ServiceUrl must end with a slash, or the path
        ' runs into the last segment of the base.
        Dim _requestUrl As String = _serviceUrl & "api/v2/ping"

        ' The marker is logged before CleanState, so the blank request and response calls follow
        ' the marker of the call they belong to.
        _logger.AppendLogMessage("*** Ping")
        CleanState()
        ' On a missing URL or key the method returns before any network activity, with
        ' ErrorMessage already set and logged inside CheckMandatoryParams.
        If (Not CheckMandatoryParams()) Then Return False

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "GET"
        _request.ContentType = "application/json; charset:utf-8"
        ' WebHeaderCollection.Add accepts Authorization here because it is not one of the
        ' restricted headers that must be set through a property.
        _request.Headers.Add("Authorization", _apiKey)
        ' Applies to the wait inside GetResponse below; this GET writes no body, so GetResponse is
        ' the only network step.
        _request.Timeout = _requestTimeout


        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                ' The whole body is read into a string and stored in the field before any parsing,
                ' so ServiceResponseRaw still holds the text if JObject.Parse later throws.
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.SelectToken("status")?.ToString() = "OK" Then
                ' SelectToken gives Nothing when status is absent, and ?. carries that Nothing
                ' into the comparison, where it does not equal OK, so a missing status and any
                ' other value both reach the fallback. A JSON string compares as its bare text, so
                ' {"status":"OK"} gives True.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije potvrdio dostupnost servisa!"
            ' A reply that parsed as a JSON object but lacks status OK lands here; the body is
            ' already in ServiceResponseRaw and has been logged.
            _logger.AppendLogMessage(_errorMessage)
            Return False

        ' Handle WebException specifically
        Catch ex As WebException
            ' The generic text is set first, so it stands whenever the reply cannot supply an
            ' error field of its own.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            ' HttpWebRequest raises WebException both for an HTTP error status, where ex.Response
            ' carries the server's reply, and for failures such as a timeout or name resolution,
            ' where ex.Response is Nothing and only the generic message and the exception text are
            ' logged.
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    ' The error body is read the same way as a success body, so ServiceResponseRaw
                    ' shows what the server said even when the call fails.
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    ' Only a JSON object body with an error property replaces the message. A
                    ' non-JSON body or a JSON array makes Parse throw, and an object without error
                    ' makes GetValue return Nothing so ToString throws; either way the inner Catch
                    ' keeps the generic text. For example {"error":"X"} yields "GREŠKA: X".
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            ' Both the message for the user and the raw exception text are logged, so the log
            ' keeps the HTTP status or network reason that ErrorMessage may hide.
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        ' Handle exception
        Catch ex As Exception
            ' Reached for failures not raised as WebException, such as JObject.Parse rejecting a
            ' success body that is not a JSON object; ServiceResponseRaw still holds that body for
            ' inspection.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' POSTs a document string with a caller-supplied software identifier. True means the reply
    ''' object carries an id, which the caller then reads from ServiceResponseRaw.
    ''' </summary>
    Public Function [Send](document As String, softwareId As String) As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/send"

        _logger.AppendLogMessage("*** Send")
        CleanState()
        ' The shared URL and key check runs before the argument checks, so when everything is
        ' missing the URL message wins.
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(document)) Then
            ' Only null or empty text is rejected; the content is not inspected, so whitespace or
            ' non-XML text is sent as is and left for the server to judge.
            _errorMessage = "GREŠKA: XML dokumenta je obavezan!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(softwareId)) Then
            ' Checked after document, so when both arguments are empty only the document message
            ' is reported.
            _errorMessage = "GREŠKA: Neispravan softwareId!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        ' A POST needs its body written through GetRequestStream before GetResponse, and the Try
        ' block below keeps that order.
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            ' JProperty stores the document as a JSON string value, so quotes, backslashes and
            ' line breaks in the XML are escaped when the object is serialized and do not break
            ' the body.
            _requestJson.Add(New JProperty("document", document))
            _requestJson.Add(New JProperty("softwareId", softwareId))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            ' The text is encoded as UTF-8 bytes and written in one call. The Using closes the
            ' request stream before GetResponse, so the whole body has been handed over before the
            ' reply is awaited.
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                ' From here on, the reply is handled exactly as in Ping: stored raw, logged, then
                ' parsed as a JSON object.
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("id") Then
                ' Only the presence of id is tested, not its value, so even {"id":null} counts as
                ' sent.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio ID računa. Slanje e-računa nije uspjelo!"
            ' A parsed reply without id ends here, and ServiceResponseRaw keeps it for the caller
            ' to examine.
            _logger.AppendLogMessage(_errorMessage)
            Return False

        ' Handle WebException specifically
        Catch ex As WebException
            ' This branch mirrors Ping's: an error body that parses as an object with an error
            ' member overrides this default.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        ' Handle exception
        Catch ex As Exception
            ' This branch also covers a success body that is not a JSON object, because
            ' JObject.Parse throws a JSON reader exception rather than a WebException.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches one document by id with a GET. True means the reply object has a document key, whose
    ''' content the caller reads from ServiceResponseRaw.
    ''' </summary>
    Public Function GetDocument(id As String) As Boolean
        ' The id is concatenated into the path without escaping, so it must already be valid as a
        ' URL path segment. The URL is built before the id check; an empty id makes the method
        ' return before the URL is used.
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/get/" & id

        _logger.AppendLogMessage("*** Get")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(id)) Then
            ' Reached only after the URL and key check has passed, so this message appears only
            ' when the settings are in place.
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        ' As in Ping, no body is written, so the timeout governs only the wait in GetResponse.
        _request.Method = "GET"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("document") Then
                ' Presence of the key is enough; an empty or null document value still returns
                ' True.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio e-račun za traženi ID!"
            ' A reply object without a document key ends here; the server's wording, if any, stays
            ' only in ServiceResponseRaw, because the error field is read only on the WebException
            ' path.
            _logger.AppendLogMessage(_errorMessage)
            Return False

        ' Handle WebException specifically
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetDocument, but on the visualization path. Success needs a pdf key, and its
    ''' value is left in ServiceResponseRaw for the caller to extract.
    ''' </summary>
    Public Function Visualization(id As String) As Boolean
        ' The id is concatenated into the path unescaped here as well, and the URL is discarded by
        ' the early return when the id is empty.
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/visualization/" & id

        _logger.AppendLogMessage("*** Visualization")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(id)) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "GET"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("pdf") Then
                ' Only the presence of pdf is tested; its content is not read or decoded by this
                ' method.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio PDF vizualizaciju za traženi ID!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            ' The same error-body handling applies as in the other calls, so a JSON object with an
            ' error member from this path replaces the generic text.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists incoming documents, optionally filtered by issue dates and status. An empty string
    ''' means leave that filter out, so calling with no arguments requests the unfiltered list. The
    ''' reply must be a JSON array rather than an object.
    ''' </summary>
    Public Function Incoming(Optional issuedFrom As String = "", Optional issuedTo As String = "", Optional status As String = "") As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/incoming"

        _logger.AppendLogMessage("*** Incoming")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Construct query params
        Dim _queryParams As New ArrayList
        If Not String.IsNullOrEmpty(issuedFrom) Then
            ' ParseExact demands two-digit day and month, dots, and a four-digit year. It runs
            ' outside the Try block, so any other form throws FormatException to the caller
            ' instead of setting ErrorMessage; by then CleanState has already blanked the state.
            Dim _date As DateTime = DateTime.ParseExact(issuedFrom, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            ' The parsed value has no time part, so the result always ends in T00:00:00, with the
            ' day-month-year input rearranged to year-month-day.
            Dim _formatDate As String = _date.ToString("yyyy-MM-ddTHH:mm:ss")
            ' EscapeDataString turns each colon into %3A, so the value reaches the query as
            ' year-month-dayT00%3A00%3A00.
            _queryParams.Add("issuedFrom=" & Uri.EscapeDataString(_formatDate))
        End If
        If Not String.IsNullOrEmpty(issuedTo) Then
            Dim _date As DateTime = DateTime.ParseExact(issuedTo, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim _formatDate As String = _date.ToString("yyyy-MM-ddTHH:mm:ss")
            ' issuedTo is given the same midnight time as issuedFrom rather than the end of its
            ' day.
            _queryParams.Add("issuedTo=" & Uri.EscapeDataString(_formatDate))
        End If

        If Not String.IsNullOrEmpty(status) Then
            ' Unlike the dates, status is appended unescaped, so it must already be safe in a
            ' query string.
            _queryParams.Add("status=" & status)
        End If

        ' Append query params
        If _queryParams.Count <> 0 Then
            ' Join puts & between the collected pairs in the order issuedFrom, issuedTo, status.
            ' With only status set the URL ends in ?status= and the value; with nothing set, no ?
            ' is added at all.
            _requestUrl &= "?" & Join(_queryParams.ToArray, "&")
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
            _request.Method = "GET"
            _request.ContentType = "application/json; charset:utf-8"
            _request.Headers.Add("Authorization", _apiKey)
            _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JArray = JArray.Parse(_serviceResponseRaw)

            ' Check response
            If (_serviceResponse.Count = 0 OrElse TryCast(_serviceResponse.First, JObject).ContainsKey("id")) Then
                ' OrElse stops at an empty array, which counts as success, before First is
                ' touched; otherwise only the first element is tested for id. A first element that
                ' is not an object makes TryCast return Nothing, and the call then fails through
                ' the general Catch with the communication message. A JSON object body makes
                ' JArray.Parse throw and fails the same way.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio listu ulaznih računa!"
            ' Reached only for a non-empty array whose first object lacks id; later elements are
            ' never examined.
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            ' Error bodies are still parsed as a JSON object here, even though a success body is
            ' an array.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of Incoming against the outgoing path, with the same filter rules, date handling and
    ''' array check; only the path, the marker and the fallback message differ.
    ''' </summary>
    Public Function Outgoing(Optional issuedFrom As String = "", Optional issuedTo As String = "", Optional status As String = "") As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/outgoing"

        _logger.AppendLogMessage("*** Outgoing")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Construct query params
        Dim _queryParams As New ArrayList
        If Not String.IsNullOrEmpty(issuedFrom) Then
            ' This ParseExact also runs outside the Try, so a wrongly formed issuedFrom throws
            ' FormatException to the caller before any request is built.
            Dim _date As DateTime = DateTime.ParseExact(issuedFrom, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim _formatDate As String = _date.ToString("yyyy-MM-ddTHH:mm:ss")
            _queryParams.Add("issuedFrom=" & Uri.EscapeDataString(_formatDate))
        End If
        If Not String.IsNullOrEmpty(issuedTo) Then
            ' issuedTo follows the same dd.MM.yyyy rule and the same midnight time.
            Dim _date As DateTime = DateTime.ParseExact(issuedTo, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim _formatDate As String = _date.ToString("yyyy-MM-ddTHH:mm:ss")
            _queryParams.Add("issuedTo=" & Uri.EscapeDataString(_formatDate))
        End If

        If Not String.IsNullOrEmpty(status) Then
            ' Appended raw, like in Incoming, so spaces or & in status would have to be escaped by
            ' the caller.
            _queryParams.Add("status=" & status)
        End If

        ' Append query params
        If _queryParams.Count <> 0 Then
            ' When all three filters are empty the bare outgoing path is requested.
            _requestUrl &= "?" & Join(_queryParams.ToArray, "&")
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "GET"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JArray = JArray.Parse(_serviceResponseRaw)

            ' Check response
            If (_serviceResponse.Count = 0 OrElse TryCast(_serviceResponse.First, JObject).ContainsKey("id")) Then
                ' An empty array is success; otherwise only the first element's id key decides.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio listu izlaznih računa!"
            ' The fallback message differs from Incoming's, and this difference is the only way to
            ' tell the two listings apart in the log.
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads status data for one document id. Success needs an id key in the reply object, while
    ''' the status details themselves stay in ServiceResponseRaw.
    ''' </summary>
    Public Function Status(id As String) As Boolean
        ' The id goes into the path unescaped, under the same rule as GetDocument.
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/status/" & id

        _logger.AppendLogMessage("*** Status")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(id)) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "GET"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("id") Then
                ' The id in the reply is not compared with the requested id; any id key is enough.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio podatke o statusu za traženi ID!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            ' An error status from the status path flows through the same error-field extraction
            ' as every other call.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' POSTs a new status for one document. note is sent only when non-empty and
    ''' partialPaymentAmount only when non-zero, so an explicit zero amount cannot be sent.
    ''' </summary>
    Public Function ChangeStatus(id As String, status As String, Optional note As String = "", Optional partialPaymentAmount As Double = 0) As Boolean
        ' The id is appended unescaped, and status goes in the body rather than the URL.
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/changestatus/" & id

        _logger.AppendLogMessage("*** ChangeStatus")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(id)) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        ' status is checked only for being non-empty; its value is passed through unchanged for
        ' the server to accept or reject.
        If (String.IsNullOrEmpty(status)) Then
            _errorMessage = "GREŠKA: Neispravan status računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            _requestJson.Add(New JProperty("status", status))
            ' changedOn is stamped from the local clock when the body is built, with milliseconds
            ' and no offset, so the server receives local wall-clock time rather than UTC.
            _requestJson.Add(New JProperty("changedOn", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fff")))

            ' Add optional params
            If Not String.IsNullOrEmpty(note) Then
                ' Omitted rather than sent empty, so the body of a call with no note has only
                ' status and changedOn unless an amount is given.
                _requestJson.Add(New JProperty("note", note))
            End If
            ' Zero doubles as "not given": 0 omits the property, while any other value, negative
            ' ones included, is written as a JSON number; for example 12.5 adds
            ' "partialPaymentAmount": 12.5.
            If partialPaymentAmount <> 0 Then
                _requestJson.Add(New JProperty("partialPaymentAmount", partialPaymentAmount))
            End If

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("id") Then
                ' Success is judged by an id key in the reply, not by the echoed status value.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio potvrdu o promjeni statusa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            ' A rejected status change usually comes back as an HTTP error and so arrives here,
            ' where the server's error text, if present, becomes ErrorMessage.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a document to the validation path. True only when the reply object has an Errors
    ''' member with no children.
    ''' </summary>
    Public Function Validate(document As String) As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/document/validate"

        _logger.AppendLogMessage("*** Validate")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(document)) Then
            ' This check precedes the request, so validating empty text never reaches the server.
            _errorMessage = "GREŠKA: XML dokumenta je obavezan!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            ' The body carries the document alone, escaped as a JSON string, without the software
            ' identifier that Send adds.
            _requestJson.Add(New JProperty("document", document))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("Errors") AndAlso _serviceResponse.GetValue("Errors").Count() = 0 Then
                ' ContainsKey guards GetValue, so Count() never runs on Nothing. {"Errors":[]}
                ' gives True, while {"Errors":[{...}]} counts 1 and fails; a reply without Errors
                ' also fails. The key match is case-sensitive, so a lower-case errors member does
                ' not count.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: XML nije prošao validaciju!"
            ' This message marks a document the server answered but rejected, as opposed to the
            ' communication message. The individual errors are left in ServiceResponseRaw.
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' POSTs a document with a type string to the reporting path. True means the reply object has
    ''' responseId.
    ''' </summary>
    Public Function ReportDocument(document As String, type As String) As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/ereporting/reportdocument"

        _logger.AppendLogMessage("*** ReportDocument")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(document)) Then
            _errorMessage = "GREŠKA: XML dokumenta je obavezan!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        ' type is checked only for being non-empty, and its value goes into the body unchanged.
        If (String.IsNullOrEmpty(type)) Then
            _errorMessage = "GREŠKA: Neispravan tip dokumenta!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            _requestJson.Add(New JProperty("document", document))
            ' Added after document, so the serialized body lists document first, then type.
            _requestJson.Add(New JProperty("type", type))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("responseId") Then
                ' Only the presence of responseId is tested; the reported status inside the reply
                ' is left for the caller to read from ServiceResponseRaw.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio status evidencije računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            ' A failed report flows through the same error-field extraction, so an error member
            ' from the server becomes the message.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a payment against a document id. Unlike the calls above, it decides success by the
    ''' HTTP status alone and never reads a success body.
    ''' </summary>
    Public Function Paid(id As String, paidAmount As Double, paymentDate As String, paymentType As String) As Boolean
        ' The id is appended to the path unescaped.
        Dim _requestUrl As String = _serviceUrl & "api/v2/ereporting/paid/" & id

        _logger.AppendLogMessage("*** Paid")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(id)) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        ' Only emptiness is checked here; the date's format is checked later by ParseExact inside
        ' the Try.
        If (String.IsNullOrEmpty(paymentDate)) Then
            _errorMessage = "GREŠKA: Neispravan datum plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(paymentType)) Then
            _errorMessage = "GREŠKA: Neispravan tip plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            ' paidAmount is written as a JSON number without any range check, so zero or negative
            ' amounts are sent as given.
            _requestJson.Add(New JProperty("paidAmount", paidAmount))
            ' Unlike in Incoming, this ParseExact sits inside the Try, so a wrongly formed
            ' paymentDate ends in the general Catch with the communication message and False, with
            ' nothing sent yet.
            Dim _date As DateTime = DateTime.ParseExact(paymentDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            ' Only the date is kept: day-month-year text becomes year-month-day with no time part,
            ' unlike the query dates in Incoming.
            Dim _formatDate As String = _date.ToString("yyyy-MM-dd")
            _requestJson.Add(New JProperty("paymentDate", _formatDate))
            _requestJson.Add(New JProperty("paymentType", paymentType))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                ' GetResponse returns rather than throws for 2xx replies, so a 201 or 204 reaches
                ' the fallback message below; statuses of 400 and above raise WebException and
                ' never get here.
                If CType(_response, HttpWebResponse).StatusCode = HttpStatusCode.OK Then
                    Return True
                End If

                ' Unexpected response
                _errorMessage = "GREŠKA: Server nije vratio očekivani odgovor!"
                ' ServiceResponseRaw stays empty on this branch, because the body was never read.
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End Using

        ' Handle WebException specifically
        Catch ex As WebException
            ' Error statuses are the only replies whose body this method reads, so on failure
            ' ServiceResponseRaw and the log show the server's answer.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports a payment when no service id is at hand, identifying the document instead by
    ''' customerPartyId, documentId, issueDate and supplierPartyId, all of which must be non-empty.
    ''' </summary>
    Public Function PaidWithoutId(paidAmount As Double, paymentDate As String, paymentType As String, customerPartyId As String, documentId As String, issueDate As String, supplierPartyId As String) As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/ereporting/paid"

        _logger.AppendLogMessage("*** PaidWithoutId")
        CleanState()
        ' paidAmount has no check of its own, so it is sent whatever its value once the text
        ' arguments pass.
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(paymentDate)) Then
            ' The argument checks run in parameter order, so the first empty argument decides
            ' which message is reported.
            _errorMessage = "GREŠKA: Neispravan datum plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(paymentType)) Then
            _errorMessage = "GREŠKA: Neispravan tip plaćanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(customerPartyId)) Then
            _errorMessage = "GREŠKA: Neispravan OIB kupca!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(documentId)) Then
            _errorMessage = "GREŠKA: Neispravan broj računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(issueDate)) Then
            _errorMessage = "GREŠKA: Neispravan datum izdavanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(supplierPartyId)) Then
            _errorMessage = "GREŠKA: Neispravan OIB izdavatelja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            _requestJson.Add(New JProperty("paidAmount", paidAmount))
            ' Parsed inside the Try, as in Paid, so a bad paymentDate becomes False with the
            ' communication message.
            Dim _date As DateTime = DateTime.ParseExact(paymentDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim _formatDate As String = _date.ToString("yyyy-MM-dd")
            _requestJson.Add(New JProperty("paymentDate", _formatDate))
            _requestJson.Add(New JProperty("paymentType", paymentType))
            _requestJson.Add(New JProperty("customerPartyId", customerPartyId))
            _requestJson.Add(New JProperty("documentId", documentId))
            ' _date and _formatDate are reused for issueDate. A failure on either date abandons
            ' the whole body before anything is sent.
            _date = DateTime.ParseExact(issueDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            _formatDate = _date.ToString("yyyy-MM-dd")
            _requestJson.Add(New JProperty("issueDate", _formatDate))
            _requestJson.Add(New JProperty("supplierPartyId", supplierPartyId))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                ' The same status rule as Paid applies: only 200 gives True, and the reply body is
                ' not read.
                If CType(_response, HttpWebResponse).StatusCode = HttpStatusCode.OK Then
                    Return True
                End If

                ' Unexpected response
                _errorMessage = "GREŠKA: Server nije vratio očekivani odgovor!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End Using

            ' Handle WebException specifically
        Catch ex As WebException
            ' As in Paid, this branch is the only place where this method captures a reply body.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports a rejection for a document id. The body carries rejectionDate as a plain date plus
    ''' rejectionReason and rejectionType, and success is judged by HTTP 200 alone.
    ''' </summary>
    Public Function Rejected(id As String, rejectionDate As String, rejectionReason As String, rejectionType As String) As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/ereporting/rejected/" & id

        _logger.AppendLogMessage("*** Rejected")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(id)) Then
            _errorMessage = "GREŠKA: Neispravan ID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        ' As in Paid, only emptiness is checked here; the format is enforced by ParseExact inside
        ' the Try.
        If (String.IsNullOrEmpty(rejectionDate)) Then
            _errorMessage = "GREŠKA: Neispravan datum odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(rejectionReason)) Then
            _errorMessage = "GREŠKA: Neispravan razlog odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(rejectionType)) Then
            _errorMessage = "GREŠKA: Neispravan tip odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            ' This parse is the first statement in the Try, so a wrongly formed rejectionDate
            ' fails the call before the body is built or the request stream is opened.
            Dim _date As DateTime = DateTime.ParseExact(rejectionDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim _formatDate As String = _date.ToString("yyyy-MM-dd")
            _requestJson.Add(New JProperty("rejectionDate", _formatDate))
            _requestJson.Add(New JProperty("rejectionReason", rejectionReason))
            ' reason and type are passed through unchanged; their allowed values are left to the
            ' server.
            _requestJson.Add(New JProperty("rejectionType", rejectionType))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                ' Any 2xx other than 200 returns False with the fallback message, as in Paid.
                If CType(_response, HttpWebResponse).StatusCode = HttpStatusCode.OK Then
                    Return True
                End If

                ' Unexpected response
                _errorMessage = "GREŠKA: Server nije vratio očekivani odgovor!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End Using

            ' Handle WebException specifically
        Catch ex As WebException
            ' The rejection endpoint's error body is read and parsed like every other, so its
            ' error member becomes ErrorMessage.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of PaidWithoutId for rejections. It takes the three rejection fields plus the
    ''' same identifying fields, all of which must be non-empty, and the first empty one in
    ''' parameter order decides the message.
    ''' </summary>
    Public Function RejectedWithoutId(rejectionDate As String, rejectionReason As String, rejectionType As String, customerPartyId As String, documentId As String, issueDate As String, supplierPartyId As String) As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/ereporting/rejected"

        _logger.AppendLogMessage("*** RejectedWithoutId")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(rejectionDate)) Then
            _errorMessage = "GREŠKA: Neispravan datum odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(rejectionReason)) Then
            _errorMessage = "GREŠKA: Neispravan razlog odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(rejectionType)) Then
            _errorMessage = "GREŠKA: Neispravan tip odbijanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(customerPartyId)) Then
            _errorMessage = "GREŠKA: Neispravan OIB kupca!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(documentId)) Then
            _errorMessage = "GREŠKA: Neispravan broj računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(issueDate)) Then
            _errorMessage = "GREŠKA: Neispravan datum izdavanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        If (String.IsNullOrEmpty(supplierPartyId)) Then
            _errorMessage = "GREŠKA: Neispravan OIB izdavatelja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            ' Parsed inside the Try, so a bad rejectionDate becomes False rather than an exception
            ' to the caller.
            Dim _date As DateTime = DateTime.ParseExact(rejectionDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            Dim _formatDate As String = _date.ToString("yyyy-MM-dd")
            _requestJson.Add(New JProperty("rejectionDate", _formatDate))
            _requestJson.Add(New JProperty("rejectionReason", rejectionReason))
            _requestJson.Add(New JProperty("rejectionType", rejectionType))
            _requestJson.Add(New JProperty("customerPartyId", customerPartyId))
            _requestJson.Add(New JProperty("documentId", documentId))
            ' issueDate reuses the same variables and the same dd.MM.yyyy rule; if either date
            ' fails, nothing is sent.
            _date = DateTime.ParseExact(issueDate, "dd.MM.yyyy", DateTimeFormatInfo.InvariantInfo)
            _formatDate = _date.ToString("yyyy-MM-dd")
            _requestJson.Add(New JProperty("issueDate", _formatDate))
            _requestJson.Add(New JProperty("supplierPartyId", supplierPartyId))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                ' Success again rests on status 200 alone, with ServiceResponseRaw left empty.
                If CType(_response, HttpWebResponse).StatusCode = HttpStatusCode.OK Then
                    Return True
                End If

                ' Unexpected response
                _errorMessage = "GREŠKA: Server nije vratio očekivani odgovor!"
                _logger.AppendLogMessage(_errorMessage)
                Return False
            End Using

            ' Handle WebException specifically
        Catch ex As WebException
            ' On an HTTP error the server's body is kept in ServiceResponseRaw, even though a
            ' success body is never read by this method.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries reporting requests for one documentId and issueYear, with optional VAT-id and type
    ''' filters. True means the reply object has a requests member, which the caller reads from
    ''' ServiceResponseRaw.
    ''' </summary>
    Public Function Requests(documentId As String, issueYear As String, Optional supplierPartyVATId As String = "", Optional customerPartyVATId As String = "", Optional type As String = "") As Boolean
        Dim _requestUrl As String = _serviceUrl & "api/v2/ereporting/requests"

        _logger.AppendLogMessage("*** Requests")
        CleanState()
        If (Not CheckMandatoryParams()) Then Return False

        ' Check mandatory params
        If (String.IsNullOrEmpty(documentId)) Then
            _errorMessage = "GREŠKA: Neispravan broj dokumenta!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If
        ' issueYear is checked only for emptiness, not for being a number.
        If (String.IsNullOrEmpty(issueYear)) Then
            _errorMessage = "GREŠKA: Neispravna godina izdavanja dokumenta!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Construct query params
        Dim _queryParams As New ArrayList
        ' Only documentId goes through EscapeDataString, so characters such as / or & in it become
        ' %2F or %26 and stay inside the value.
        _queryParams.Add("documentId=" & Uri.EscapeDataString(documentId))
        ' issueYear and the optional filters are appended as given, so they must already be safe
        ' in a query string.
        _queryParams.Add("issueYear=" & issueYear)
        If Not String.IsNullOrEmpty(supplierPartyVATId) Then
            _queryParams.Add("supplierPartyVATId=" & supplierPartyVATId)
        End If
        If Not String.IsNullOrEmpty(customerPartyVATId) Then
            _queryParams.Add("customerPartyVATId=" & customerPartyVATId)
        End If
        If Not String.IsNullOrEmpty(type) Then
            _queryParams.Add("type=" & type)
        End If

        ' Append query params
        If _queryParams.Count <> 0 Then
            ' The two mandatory pairs are always added, so this test is always true here and the
            ' URL always starts its query with documentId and issueYear.
            _requestUrl &= "?" & Join(_queryParams.ToArray, "&")
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "GET"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, "")

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("requests") Then
                ' An empty requests array still counts as success; only a missing key fails.
                Return True
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio listu zahtjeva eIzvještavanja!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

            ' Handle WebException specifically
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a three-way code instead of a Boolean: 0 when publishedOnAms is true, 1 when the key
    ''' is present with any other value, and 2 for every failure, including missing settings, an
    ''' empty identifier and communication errors. ErrorMessage is set only for 2.
    ''' </summary>
    Public Function Check(identifier As String) As Integer
        Dim _requestUrl As String = _serviceUrl & "api/v2/ams/check"

        _logger.AppendLogMessage("*** Check")
        CleanState()
        ' A failure of the URL or key check maps to 2 here rather than to False.
        If (Not CheckMandatoryParams()) Then Return 2

        ' Check mandatory params
        If (String.IsNullOrEmpty(identifier)) Then
            _errorMessage = "GREŠKA: Neispravan identifier tvrtke!"
            _logger.AppendLogMessage(_errorMessage)
            ' An empty identifier is reported with code 2, the same as a communication failure, so
            ' callers must read ErrorMessage to tell the two apart.
            Return 2
        End If

        ' Create WebRequest
        Dim _request As WebRequest = WebRequest.Create(_requestUrl)
        _request.Method = "POST"
        _request.ContentType = "application/json; charset:utf-8"
        _request.Headers.Add("Authorization", _apiKey)
        _request.Timeout = _requestTimeout

        ' Execute WebRequest
        Try
            ' Populate body data
            Dim _requestJson As New JObject
            ' The schema value is a fixed JSON number sent with every check; only identifier comes
            ' from the caller.
            _requestJson.Add(New JProperty("schema", 9934))
            _requestJson.Add(New JProperty("identifier", identifier))

            ' Convert body data
            Dim _requestText = _requestJson.ToString()

            ' Store request for logging
            _logger.LogRequestMessage(_requestUrl, _requestText)

            ' Write request data and create request writer
            Dim _requestByte() As Byte = Encoding.UTF8.GetBytes(_requestText)
            Using _requestWriter As Stream = _request.GetRequestStream()
                _requestWriter.Write(_requestByte, 0, _requestByte.Length)
            End Using

            ' Get response stream and create response reader
            Using _response As WebResponse = _request.GetResponse
                Using _streamReader As New StreamReader(_response.GetResponseStream)
                    ' Store response for error parsing
                    _serviceResponseRaw = _streamReader.ReadToEnd()
                End Using
            End Using

            ' Store response for logging
            _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

            ' Parse response
            Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)

            ' Check response
            If _serviceResponse.ContainsKey("publishedOnAms") Then
                ' JValue.ToString gives the .NET text of the value, so JSON true becomes True and
                ' returns 0, while JSON false becomes False and returns 1; a null value gives
                ' empty text and also returns 1.
                If _serviceResponse.GetValue("publishedOnAms").ToString() = "True" Then
                    Return 0
                Else
                    Return 1
                End If
            End If

            ' Unexpected response
            _errorMessage = "GREŠKA: Server nije vratio potvrdu registracije u AMS sustavu!"
            _logger.AppendLogMessage(_errorMessage)
            ' Reached when the reply object lacks publishedOnAms, so 2 here means the answer is
            ' unknown, not that the identifier is unpublished.
            Return 2

            ' Handle WebException specifically
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            If Not ex.Response Is Nothing Then

                ' Get response stream and create response reader
                Using _response As WebResponse = ex.Response
                    Using _streamReader As New StreamReader(_response.GetResponseStream)
                        ' Store response for error parsing
                        _serviceResponseRaw = _streamReader.ReadToEnd()
                    End Using
                End Using

                ' Store response for logging
                _logger.LogResponseMessage(_requestUrl, _serviceResponseRaw)

                ' Try parsing WebException
                Try
                    Dim _serviceResponse As JObject = JObject.Parse(_serviceResponseRaw)
                    _errorMessage = "GREŠKA: " & _serviceResponse.GetValue("error").ToString()
                Catch ex2 As Exception
                    ' leave default
                End Try
            End If
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            ' The WebException path also yields 2, so a server-side error and a network failure
            ' are told apart only through ErrorMessage and the log.
            Return 2

            ' Handle exception
        Catch ex As Exception
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            ' A success body that is not a JSON object also ends here with 2, while
            ' ServiceResponseRaw keeps the unparsed text.
            Return 2
        End Try
    End Function
End Class
