Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml

''' <summary>
''' Client for the tax authority's SOAP service. Each public Evidentiraj method runs the same steps:
''' reset state, check settings, stamp the send time, load the certificate, sign the payload
''' element, POST, and parse the reply. It returns True only when the reply holds prihvacenZahtjev
''' equal to "true". On False, ErrorMessage holds the readable reason and ServiceResponseRaw holds
''' the reply body, if any. The next call overwrites both, so read them before calling again.
''' </summary>
Public Class Porezna
    Protected _logger As New Logger
    Protected _serviceUrl As String
    Protected _certificateFilePath As String
    Protected _certificatePassword As String
    Protected _requestTimeout As Integer = 100000

    ''' <summary>
    ''' Raw body of the last reply, whether it came with a success status or inside a WebException;
    ''' empty when nothing was received.
    ''' </summary>
    Protected _serviceResponseRaw As String
    Protected _errorMessage As String

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        'added 20250708
        'src: https://codebling.com/help/ftp-net-with-tls-12
        'hot-fix: force TLS 1.2 otherwise we return "error 403: forbidden"
        Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Service URL
    ''' </summary>
    Public Property ServiceUrl As String
        Set(ByVal value As String)
            _serviceUrl = value
        End Set
        Get
            Return _serviceUrl
        End Get
    End Property

    ''' <summary>
    ''' Certificate file path
    ''' </summary>
    Public Property CertificateFilePath As String
        Set(ByVal value As String)
            _certificateFilePath = value
        End Set
        Get
            Return _certificateFilePath
        End Get
    End Property

    ''' <summary>
    ''' Certificate password
    ''' </summary>
    Public Property CertificatePassword As String
        Set(ByVal value As String)
            _certificatePassword = value
        End Set
        Get
            Return _certificatePassword
        End Get
    End Property

    ''' <summary>
    ''' Request timeout
    ''' </summary>
    Public Property RequestTimeout As Integer
        Set(ByVal value As Integer)
            _requestTimeout = value
        End Set
        Get
            Return _requestTimeout
        End Get
    End Property

    ''' <summary>
    ''' Service response raw
    ''' </summary>
    Public ReadOnly Property ServiceResponseRaw As String
        Get
            Return _serviceResponseRaw
        End Get
    End Property

    ''' <summary>
    ''' Log files path
    ''' </summary>
    Public Property LogDirPath As String
        Set(value As String)
            _logger.LogDirPath = value
        End Set
        Get
            Return _logger.LogDirPath
        End Get
    End Property

    ''' <summary>
    ''' Error message
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Clean state
    ''' </summary>
    Private Sub CleanState()
        ' Runs at the start of every call so ErrorMessage, ServiceResponseRaw and the logged
        ' request and response never carry over from a previous call.
        _serviceResponseRaw = ""
        _errorMessage = ""
        _logger.LogRequestMessage("", "")
        _logger.LogResponseMessage("", "")
    End Sub

    ''' <summary>
    ''' Check mandatory params
    ''' </summary>
    Private Function CheckMandatoryParams()

        ' Checks run in this order and stop at the first failure, so ErrorMessage names only the
        ' first missing setting. An empty password is rejected too, so a certificate file without
        ' a password cannot be used.
        If String.IsNullOrEmpty(_serviceUrl) Then
            _errorMessage = "GREŠKA: Neispravan URL!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(_certificateFilePath) Then
            _errorMessage = "GREŠKA: Neispravan certifikat!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(_certificatePassword) Then
            _errorMessage = "GREŠKA: Neispravna lozinka!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Evidentiraj e-racun
    ''' </summary>
    Public Function EvidentirajERacun(xml As String) As Boolean
        'log
        _logger.AppendLogMessage("*** EvidentirajERacun")

        'prepare
        CleanState()

        'mandatory params?
        If Not CheckMandatoryParams() Then Return False

        'create http web request
        Dim request As HttpWebRequest = WebRequest.Create(_serviceUrl)
        ' ContentType declares UTF-8, which must match the encoding used below to turn the request
        ' string into bytes.
        request.ContentType = "text/xml; charset=utf-8;"
        request.Method = "POST"
        request.Timeout = _requestTimeout

        'add SOAP document
        Dim soapDocument As New XmlDocument
        ' This parse and the timestamp step run outside the Try blocks, so malformed XML or a
        ' missing datumVrijemeSlanja element throws to the caller instead of returning False.
        soapDocument.LoadXml(xml)

        'update SOAP document datum i vrijeme slanja
        ' GetElementsByTagName matches the prefixed name, so the input must spell this element
        ' with the efis prefix. The stamp is local time with four fractional digits and no offset,
        ' e.g. a time part of 14:05:09.1234. It is set before signing because any change to signed
        ' content afterwards breaks the digest.
        soapDocument.GetElementsByTagName("efis:datumVrijemeSlanja").Item(0).InnerText = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.ffff")

        'load certificate FIRST - create a new X509Certificate2 instance with cert path and cert password
        Dim certificate As X509Certificate2
        Try
            ' The certificate file is read on every call. A wrong path or password lands here and
            ' returns False with its own message, kept apart from communication errors.
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' From here on every failure returns False. A WebException reads the authority's error
        ' body if there is one. Anything else, such as a missing payload element or a reply that
        ' is not XML, gets the generic communication message.
        Try
            'sign SOAP document - first, get the standard SOAP payload node we want to sign
            Dim xmlNodeForSigning As XmlNode = soapDocument.GetElementsByTagName("efis:EvidentirajERacunZahtjev").Item(0)

            'create signature
            soapDocument = CreateRequestSignature(soapDocument, certificate, xmlNodeForSigning)

            'get request xml document - extracts char information etc
            Dim requestStringWriter As New StringWriter
            ' The default writer adds no indentation; added whitespace inside the signed element
            ' would change its canonical form and fail verification.
            Dim requestXmlWriter As New XmlTextWriter(requestStringWriter)
            soapDocument.WriteTo(requestXmlWriter)

            'convert the XML back to a string
            Dim requestXmlString As String = requestStringWriter.ToString()

            'add request XML document for logging
            Dim requestLabel As String = request.RequestUri.ToString & " (" & xmlNodeForSigning.LocalName & ")"
            ' The request is logged before sending, so it is in the log even when the connection
            ' fails.
            _logger.LogRequestMessage(requestLabel, requestXmlString)

            'write the request
            Using requestStream As Stream = request.GetRequestStream()
                Dim requestBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(requestXmlString)
                requestStream.Write(requestBytes, 0, requestBytes.Length)
            End Using

            'get response
            Using response As WebResponse = request.GetResponse()
                'read response stream
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            'add response XML document for logging
            _logger.LogResponseMessage(requestLabel, _serviceResponseRaw)

            'parse response
            Dim responseXml As New XmlDocument()
            ' A reply that is not XML throws here and is reported as a communication error; the
            ' raw text is still in ServiceResponseRaw and the log.
            responseXml.LoadXml(_serviceResponseRaw)

            'done
            If responseXml.GetElementsByTagName("fis:prihvacenZahtjev").Count > 0 AndAlso String.Equals(responseXml.GetElementsByTagName("fis:prihvacenZahtjev").Item(0).InnerText, "true") Then
                ' Acceptance needs the exact text "true"; the comparison is ordinal, so "True" or
                ' padded text counts as not accepted.
                Return True
            End If

            'error
            _errorMessage = "GREŠKA: Server nije vratio status fiskalizacije računa!"

            ' Only the first sifra and opis are reported; further errors in the same reply stay
            ' only in ServiceResponseRaw.
            If responseXml.GetElementsByTagName("fis:greska").Count > 0 Then
                Dim responseSifra As String = responseXml.GetElementsByTagName("fis:sifra").Item(0).InnerText
                Dim responseOpis As String = responseXml.GetElementsByTagName("fis:opis").Item(0).InnerText
                _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
            End If

            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As WebException
            ' HTTP error statuses, such as a SOAP fault sent with status 500, arrive here with the
            ' body in ex.Response, so the authority's error code can still be shown.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Response is Nothing when no HTTP reply came back, as on timeouts, name resolution or
            ' TLS failures; then only the generic message is given.
            If Not ex.Response Is Nothing Then
                'read response stream
                Using reader As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using

                'add response XML document for logging
                _logger.LogResponseMessage("", _serviceResponseRaw)

                'parse response
                Dim responseXml As New XmlDocument()
                Try
                    responseXml.LoadXml(_serviceResponseRaw)
                Catch exParse As XmlException
                    ' a body that is not XML, such as a gateway's error page, keeps the generic message
                End Try

                If responseXml.GetElementsByTagName("fis:greska").Count > 0 Then
                    Dim responseSifra As String = responseXml.GetElementsByTagName("fis:sifra").Item(0).InnerText
                    Dim responseOpis As String = responseXml.GetElementsByTagName("fis:opis").Item(0).InnerText
                    _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
                End If
            End If

            _logger.AppendLogMessage(_errorMessage)
            ' The readable message is logged before the exception text, so the log shows the
            ' authority's code first.
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        Catch ex As Exception
            ' Catches everything else in the Try, including signing failures such as a certificate
            ' without an RSA private key.
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' EvidentirajNaplatu
    ''' </summary>
    Public Function EvidentirajNaplatu(xml As String) As Boolean
        ' Sends a payment record. The steps match EvidentirajERacun; only element names and
        ' prefixes differ: eiz in the request, eizv in the reply.
        'log
        _logger.AppendLogMessage("*** EvidentirajNaplatu")

        'prepare
        CleanState()

        'mandatory params?
        If Not CheckMandatoryParams() Then Return False

        'create http web request
        Dim request As HttpWebRequest = WebRequest.Create(_serviceUrl)
        request.ContentType = "text/xml; charset=utf-8;"
        request.Method = "POST"
        request.Timeout = _requestTimeout

        'add SOAP document
        Dim soapDocument As New XmlDocument
        soapDocument.LoadXml(xml)

        'update SOAP document datum i vrijeme slanja
        ' The input must spell this element with the eiz prefix; another prefix bound to the same
        ' namespace is not found.
        soapDocument.GetElementsByTagName("eiz:datumVrijemeSlanja").Item(0).InnerText = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.ffff")

        'load certificate FIRST - create a new X509Certificate2 instance with cert path and cert password
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        Try
            'sign SOAP document - first, get the standard SOAP payload node we want to sign
            Dim xmlNodeForSigning As XmlNode = soapDocument.GetElementsByTagName("eiz:EvidentirajNaplatuZahtjev").Item(0)

            'create signature
            soapDocument = CreateRequestSignature(soapDocument, certificate, xmlNodeForSigning)

            'get request xml document - extracts char information etc
            Dim requestStringWriter As New StringWriter
            Dim requestXmlWriter As New XmlTextWriter(requestStringWriter)
            soapDocument.WriteTo(requestXmlWriter)

            'convert the XML back to a string
            Dim requestXmlString As String = requestStringWriter.ToString()

            'add request XML document for logging
            Dim requestLabel As String = request.RequestUri.ToString & " (" & xmlNodeForSigning.LocalName & ")"
            _logger.LogRequestMessage(requestLabel, requestXmlString)

            'write the request
            Using requestStream As Stream = request.GetRequestStream()
                Dim requestBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(requestXmlString)
                requestStream.Write(requestBytes, 0, requestBytes.Length)
            End Using

            'get response
            Using response As WebResponse = request.GetResponse()
                'read response stream
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            'add response XML document for logging
            _logger.LogResponseMessage(requestLabel, _serviceResponseRaw)

            'parse response
            Dim responseXml As New XmlDocument()
            responseXml.LoadXml(_serviceResponseRaw)

            'done
            If responseXml.GetElementsByTagName("eizv:prihvacenZahtjev").Count > 0 AndAlso String.Equals(responseXml.GetElementsByTagName("eizv:prihvacenZahtjev").Item(0).InnerText, "true") Then
                ' Acceptance again needs the exact text "true" in eizv:prihvacenZahtjev.
                Return True
            End If

            'error
            _errorMessage = "GREŠKA: Server nije vratio status evidencije naplate računa!"

            ' Only the first eizv:sifra and eizv:opis are reported; further errors stay in
            ' ServiceResponseRaw.
            If responseXml.GetElementsByTagName("eizv:greska").Count > 0 Then
                Dim responseSifra As String = responseXml.GetElementsByTagName("eizv:sifra").Item(0).InnerText
                Dim responseOpis As String = responseXml.GetElementsByTagName("eizv:opis").Item(0).InnerText
                _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
            End If

            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If Not ex.Response Is Nothing Then
                'read response stream
                Using reader As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using

                'add response XML document for logging
                _logger.LogResponseMessage("", _serviceResponseRaw)

                'parse response
                Dim responseXml As New XmlDocument()
                Try
                    responseXml.LoadXml(_serviceResponseRaw)
                Catch exParse As XmlException
                    ' a body that is not XML, such as a gateway's error page, keeps the generic message
                End Try

                ' Error replies carried by a WebException use the same eizv prefix as normal
                ' replies.
                If responseXml.GetElementsByTagName("eizv:greska").Count > 0 Then
                    Dim responseSifra As String = responseXml.GetElementsByTagName("eizv:sifra").Item(0).InnerText
                    Dim responseOpis As String = responseXml.GetElementsByTagName("eizv:opis").Item(0).InnerText
                    _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
                End If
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

    ''' <summary>
    ''' EvidentirajOdbijanje
    ''' </summary>
    Public Function EvidentirajOdbijanje(xml As String) As Boolean
        ' Sends an invoice rejection with the same steps and prefixes as EvidentirajNaplatu; only
        ' the payload element name and the fallback message differ.
        'log
        _logger.AppendLogMessage("*** EvidentirajOdbijanje")

        'prepare
        CleanState()

        'mandatory params?
        If Not CheckMandatoryParams() Then Return False

        'create http web request
        Dim request As HttpWebRequest = WebRequest.Create(_serviceUrl)
        request.ContentType = "text/xml; charset=utf-8;"
        request.Method = "POST"
        request.Timeout = _requestTimeout

        'add SOAP document
        Dim soapDocument As New XmlDocument
        soapDocument.LoadXml(xml)

        'update SOAP document datum i vrijeme slanja
        soapDocument.GetElementsByTagName("eiz:datumVrijemeSlanja").Item(0).InnerText = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.ffff")

        'load certificate FIRST - create a new X509Certificate2 instance with cert path and cert password
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        Try
            'sign SOAP document - first, get the standard SOAP payload node we want to sign
            Dim xmlNodeForSigning As XmlNode = soapDocument.GetElementsByTagName("eiz:EvidentirajOdbijanjeZahtjev").Item(0)

            'create signature
            soapDocument = CreateRequestSignature(soapDocument, certificate, xmlNodeForSigning)

            'get request xml document - extracts char information etc
            Dim requestStringWriter As New StringWriter
            Dim requestXmlWriter As New XmlTextWriter(requestStringWriter)
            soapDocument.WriteTo(requestXmlWriter)

            'convert the XML back to a string
            Dim requestXmlString As String = requestStringWriter.ToString()

            'add request XML document for logging
            Dim requestLabel As String = request.RequestUri.ToString & " (" & xmlNodeForSigning.LocalName & ")"
            _logger.LogRequestMessage(requestLabel, requestXmlString)

            'write the request
            Using requestStream As Stream = request.GetRequestStream()
                Dim requestBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(requestXmlString)
                requestStream.Write(requestBytes, 0, requestBytes.Length)
            End Using

            'get response
            Using response As WebResponse = request.GetResponse()
                'read response stream
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            'add response XML document for logging
            _logger.LogResponseMessage(requestLabel, _serviceResponseRaw)

            'parse response
            Dim responseXml As New XmlDocument()
            responseXml.LoadXml(_serviceResponseRaw)

            'done
            If responseXml.GetElementsByTagName("eizv:prihvacenZahtjev").Count > 0 AndAlso String.Equals(responseXml.GetElementsByTagName("eizv:prihvacenZahtjev").Item(0).InnerText, "true") Then
                Return True
            End If

            'error
            _errorMessage = "GREŠKA: Server nije vratio status evidencije odbijanja računa!"

            If responseXml.GetElementsByTagName("eizv:greska").Count > 0 Then
                Dim responseSifra As String = responseXml.GetElementsByTagName("eizv:sifra").Item(0).InnerText
                Dim responseOpis As String = responseXml.GetElementsByTagName("eizv:opis").Item(0).InnerText
                _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
            End If

            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If Not ex.Response Is Nothing Then
                'read response stream
                Using reader As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using

                'add response XML document for logging
                _logger.LogResponseMessage("", _serviceResponseRaw)

                'parse response
                Dim responseXml As New XmlDocument()
                Try
                    responseXml.LoadXml(_serviceResponseRaw)
                Catch exParse As XmlException
                    ' a body that is not XML, such as a gateway's error page, keeps the generic message
                End Try

                If responseXml.GetElementsByTagName("eizv:greska").Count > 0 Then
                    Dim responseSifra As String = responseXml.GetElementsByTagName("eizv:sifra").Item(0).InnerText
                    Dim responseOpis As String = responseXml.GetElementsByTagName("eizv:opis").Item(0).InnerText
                    _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
                End If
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

    ''' <summary>
    ''' EvidentirajIsporukuZaKojuNijeIzdanERacun
    ''' </summary>
    Public Function EvidentirajIsporukuZaKojuNijeIzdanERacun(xml As String) As Boolean
        ' Records a supply for which no e-invoice was issued. It uses the same steps and prefixes
        ' as EvidentirajNaplatu, with its own payload element.
        'log
        _logger.AppendLogMessage("*** EvidentirajIsporukuZaKojuNijeIzdanERacun")

        'prepare
        CleanState()

        'mandatory params?
        If Not CheckMandatoryParams() Then Return False

        'create http web request
        Dim request As HttpWebRequest = WebRequest.Create(_serviceUrl)
        request.ContentType = "text/xml; charset=utf-8;"
        request.Method = "POST"
        request.Timeout = _requestTimeout

        'add SOAP document
        Dim soapDocument As New XmlDocument
        soapDocument.LoadXml(xml)

        'update SOAP document datum i vrijeme slanja
        soapDocument.GetElementsByTagName("eiz:datumVrijemeSlanja").Item(0).InnerText = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.ffff")

        'load certificate FIRST - create a new X509Certificate2 instance with cert path and cert password
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        Try
            'sign SOAP document - first, get the standard SOAP payload node we want to sign
            Dim xmlNodeForSigning As XmlNode = soapDocument.GetElementsByTagName("eiz:EvidentirajIsporukuZaKojuNijeIzdanERacunZahtjev").Item(0)

            'create signature
            soapDocument = CreateRequestSignature(soapDocument, certificate, xmlNodeForSigning)

            'get request xml document - extracts char information etc
            Dim requestStringWriter As New StringWriter
            Dim requestXmlWriter As New XmlTextWriter(requestStringWriter)
            soapDocument.WriteTo(requestXmlWriter)

            'convert the XML back to a string
            Dim requestXmlString As String = requestStringWriter.ToString()

            'add request XML document for logging
            Dim requestLabel As String = request.RequestUri.ToString & " (" & xmlNodeForSigning.LocalName & ")"
            _logger.LogRequestMessage(requestLabel, requestXmlString)

            'write the request
            Using requestStream As Stream = request.GetRequestStream()
                Dim requestBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(requestXmlString)
                requestStream.Write(requestBytes, 0, requestBytes.Length)
            End Using

            'get response
            Using response As WebResponse = request.GetResponse()
                'read response stream
                Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            'add response XML document for logging
            _logger.LogResponseMessage(requestLabel, _serviceResponseRaw)

            'parse response
            Dim responseXml As New XmlDocument()
            responseXml.LoadXml(_serviceResponseRaw)

            'done
            If responseXml.GetElementsByTagName("eizv:prihvacenZahtjev").Count > 0 AndAlso String.Equals(responseXml.GetElementsByTagName("eizv:prihvacenZahtjev").Item(0).InnerText, "true") Then
                Return True
            End If

            'error
            _errorMessage = "GREŠKA: Server nije vratio status evidencije računa!"

            If responseXml.GetElementsByTagName("eizv:greska").Count > 0 Then
                Dim responseSifra As String = responseXml.GetElementsByTagName("eizv:sifra").Item(0).InnerText
                Dim responseOpis As String = responseXml.GetElementsByTagName("eizv:opis").Item(0).InnerText
                _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
            End If

            _logger.AppendLogMessage(_errorMessage)
            Return False
        Catch ex As WebException
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            If Not ex.Response Is Nothing Then
                'read response stream
                Using reader As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using

                'add response XML document for logging
                _logger.LogResponseMessage("", _serviceResponseRaw)

                'parse response
                Dim responseXml As New XmlDocument()
                Try
                    responseXml.LoadXml(_serviceResponseRaw)
                Catch exParse As XmlException
                    ' a body that is not XML, such as a gateway's error page, keeps the generic message
                End Try

                If responseXml.GetElementsByTagName("eizv:greska").Count > 0 Then
                    Dim responseSifra As String = responseXml.GetElementsByTagName("eizv:sifra").Item(0).InnerText
                    Dim responseOpis As String = responseXml.GetElementsByTagName("eizv:opis").Item(0).InnerText
                    _errorMessage = "GREŠKA: " & responseSifra & " " & responseOpis
                End If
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

    'method that creates the signature and sets the signature's nodes into the soap document
    Public Function CreateRequestSignature(soapMessage As XmlDocument, certificate As X509Certificate2, signatureParentNode As XmlNode) As XmlDocument
        'setup signature class instance
        Dim signer As New SignedXmlWithId(soapMessage)
        ' Signs the document in place and appends the Signature element under signatureParentNode.
        ' The returned document is the same instance that was passed in. GetRSAPrivateKey returns
        ' Nothing when the certificate has no RSA private key, and ComputeSignature then throws.
        signer.SigningKey = certificate.GetRSAPrivateKey()

        'add key info containing our certificate to the signature node
        Dim certKeyInfo As New KeyInfo
        ' The signing certificate travels inside KeyInfo so the receiver can verify the signature
        ' from the message alone.
        certKeyInfo.AddClause(New KeyInfoX509Data(certificate))
        signer.KeyInfo = certKeyInfo

        'specifies the canonicalization method we're going to use
        signer.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl

        'specify the signature method we're going to use
        signer.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url

        'specify the particular element in the xml document we want to sign
        Dim signatureReference As New Reference("#ID-11FA8823-14DA-4B71-96B0-EDF501E9435F")

        'specify the hashing algorithm to use when generating the message digest
        ' The reference id above is fixed, so every request document must carry an element whose
        ' id attribute has exactly that value; SignedXmlWithId finds it, and ComputeSignature
        ' throws if none is found. The SHA-256 digest pairs with the RSA-SHA256 signature method.
        signatureReference.DigestMethod = SignedXml.XmlDsigSHA256Url

        'add two transforms
        ' The enveloped transform drops the Signature element from the digest, so the signature
        ' can sit inside the element it signs without changing the digest computed over it. It
        ' must come before the exclusive canonicalization.
        signatureReference.AddTransform(New XmlDsigEnvelopedSignatureTransform)

        signatureReference.AddTransform(New XmlDsigExcC14NTransform)

        'specify the message digest we want to generate and add to the signature for verification
        signer.AddReference(signatureReference)

        'generate the signature
        signer.ComputeSignature()

        'add the signature xml element to the parent node
        ' Appending must follow ComputeSignature. The parent node must belong to soapMessage, and
        ' the signature becomes its last child.
        signatureParentNode.AppendChild(signer.GetXml)

        'done - return the updated soap message
        Return soapMessage
    End Function

End Class
