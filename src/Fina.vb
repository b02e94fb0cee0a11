' Client for the Fina e-invoice SOAP services. Every public method builds one signed SOAP request
' from an embedded XML template, posts it over HTTPS with a client certificate, and reports the
' outcome as a Boolean, or as a 0/1/2 code in GetReceiverList. Each call takes the same path:
' CleanState clears the last exchange, CheckMandatoryParams and the method's own checks validate
' input, and the certificate file is loaded. The template then gets a fresh timestamp, the
' certificate as BinarySecurityToken, a new MessageID and the call's fields, after which
' FinaMsgSignature signs the envelope and the bytes are posted. The raw reply is kept in
' ServiceResponseRaw and any failure text in ErrorMessage; the next call overwrites both, so they
' must be read before it. Outgoing invoices are first signed as UBL by FinaUblSigner and embedded
' as Base64 inside the envelope.
Imports System.Globalization
Imports System.Net
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography

''' <summary>
''' One instance holds the connection settings and the outcome of the most recent call. Every public
''' method resets that outcome and then writes it again, so two calls running at once on the same
''' instance would overwrite each other's ServiceResponseRaw and ErrorMessage.
''' </summary>
Public Class Fina

    ''' <summary>
    ''' Created in the constructor and never replaced, so LogDirPath can be read or set at any time
    ''' after construction. Every method writes its start marker, signed request, reply and error
    ''' text through it.
    ''' </summary>
    Protected _logger As Logger

    ''' <summary>
    ''' Base address that each method joins directly to a fixed service path by plain string
    ''' concatenation with no separator. It therefore has to end with a slash; without one, the last
    ''' segment of the base and the first segment of the path run together.
    ''' </summary>
    Protected _serviceUrl As String
    ''' <summary>
    ''' Path of the certificate file that every call loads anew with _certificatePassword. The
    ''' loaded certificate serves three roles: TLS client certificate, BinarySecurityToken content,
    ''' and signing key for both the UBL invoice and the SOAP envelope.
    ''' </summary>
    Protected _certificateFilePath As String
    ''' <summary>
    ''' Password for the certificate file. CheckMandatoryParams refuses an empty value, so a
    ''' certificate file without a password cannot be used through this class.
    ''' </summary>
    Protected _certificatePassword As String
    ''' <summary>
    ''' Company identifier written into SupplierID or BuyerID behind the fixed prefix "9934:". A
    ''' value of 12345678901 goes out as 9934:12345678901, so callers pass only the bare number.
    ''' </summary>
    Protected _companyId As String
    ''' <summary>
    ''' Must be non-empty, because CheckMandatoryParams rejects an empty value and so stops every
    ''' call before any certificate or network work.
    ''' </summary>
    Protected _erpId As String
    ''' <summary>
    ''' Timeout in milliseconds, copied into HttpWebRequest.Timeout on every request. The
    ''' constructor sets 100000, which is 100 seconds.
    ''' </summary>
    Protected _requestTimeout As Integer
    ''' <summary>
    ''' Body of the last server reply, kept as received. It is also filled from error responses
    ''' carried by a WebException, so after a failed call it can hold a SOAP fault instead of a
    ''' normal reply.
    ''' </summary>
    Protected _serviceResponseRaw As String
    ''' <summary>
    ''' Text of the last failure. Every message the class sets starts with "GREŠKA: ", and it stays
    ''' empty after a successful call because CleanState clears it first.
    ''' </summary>
    Protected _errorMessage As String

    Public Property ServiceUrl() As String
        Get
            Return _serviceUrl
        End Get
        Set(ByVal value As String)
            _serviceUrl = value
        End Set
    End Property

    Public Property CertificateFilePath() As String
        Get
            Return _certificateFilePath
        End Get
        Set(ByVal value As String)
            _certificateFilePath = value
        End Set
    End Property

    Public Property CertificatePassword() As String
        Get
            Return _certificatePassword
        End Get
        Set(ByVal value As String)
            _certificatePassword = value
        End Set
    End Property

    Public Property CompanyID() As String
        Get
            Return _companyId
        End Get
        Set(ByVal value As String)
            _companyId = value
        End Set
    End Property

    Public Property ErpId As String
        Get
            Return _erpId
        End Get
        Set(ByVal value As String)
            _erpId = value
        End Set
    End Property

    Public Property RequestTimeout As Integer
        Get
            Return _requestTimeout
        End Get
        Set(ByVal value As Integer)
            _requestTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' The public methods return only a flag or code, so this is how callers get the actual data,
    ''' such as an invoice list, a fetched invoice or an assigned InvoiceID. Read it before the next
    ''' call, which clears it.
    ''' </summary>
    Public ReadOnly Property ServiceResponseRaw() As String
        Get
            Return _serviceResponseRaw
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the logger, so the directory is stored in the logger rather than
    ''' in this class.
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
    ''' Empty after a success. After a False or 2 result it says which step failed: settings,
    ''' parameters, certificate loading, invoice signing, communication, or a reason taken from the
    ''' server reply.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Sets up the defaults every call relies on: the logger, the request timeout, and the TLS
    ''' version.
    ''' </summary>
    Public Sub New()
        _logger = New Logger()
        ' 100000 ms is 100 seconds. Callers can change it through RequestTimeout before any call;
        ' the value is read again on each request.
        _requestTimeout = 100000
        ' ServicePointManager.SecurityProtocol is process-wide. Constructing a Fina object
        ' therefore limits every later HttpWebRequest in the process to TLS 1.2, not only the
        ' requests made by this class.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Each public method calls this right after writing its start marker, so a False return never
    ''' shows the reply or error of an earlier call. It also passes empty endpoint and message text
    ''' to the logger's request and response entries, so a failed call doesn't leave the previous
    ''' call's exchange in place.
    ''' </summary>
    Private Sub CleanState()
        ' Brisanje razmjene iz prošlog requesta
        _serviceResponseRaw = ""

        ' Brisanje prošle greške
        _errorMessage = ""

        ' Brisanje dosadašnjeg loga
        _logger.LogRequestMessage("", "")
        _logger.LogResponseMessage("", "")

    End Sub

    ''' <summary>
    ''' Checks the five settings every call needs, in a fixed order, and stops at the first empty
    ''' one. If both the URL and the certificate path are missing, only the URL message is set. Only
    ''' null or empty values are caught, so a value made of spaces passes here and is left to fail
    ''' in a later step.
    ''' </summary>
    Private Function CheckMandatoryParams()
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

        ' An empty password is refused here, even though the certificate path already passed its
        ' own check.
        If String.IsNullOrEmpty(_certificatePassword) Then
            _errorMessage = "GREŠKA: Neispravna lozinka!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' The company ID only has to be non-empty here; its content is never checked and goes into
        ' the request behind the 9934: prefix.
        If String.IsNullOrEmpty(_companyId) Then
            _errorMessage = "GREŠKA: Neispravn OIB kompanije!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(_erpId) Then
            _errorMessage = "GREŠKA: Neispravn ID programa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Availability test for the sending service. It sends the given text and returns True only
    ''' when the reply holds an Echo element in the PKI Echo namespace whose text equals the input.
    ''' A reply without that element, or with different text, counts as failure.
    ''' </summary>
    Public Function Echo(echoPoruka As String) As Boolean

        ' Echo, both send methods and GetB2BOutgoingInvoiceStatus post to this sending-service
        ' path. Every other operation in the class uses the second service path.
        Dim requestUrl = _serviceUrl & "SendB2BOutgoingInvoicePKIWebService/services/SendB2BOutgoingInvoicePKIWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** Echo")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        ' The certificate file is read on every call and never cached. A wrong path or password
        ' stops the call here with the certificate message and the exception text in the log,
        ' before anything is sent.
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        ' This runs outside any Try, so an exception raised here, for example by a base URL that
        ' can't be parsed, reaches the caller instead of producing a False return with
        ' ErrorMessage set.
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        ' SOAP over HTTP is sent as a POST with the XML as the body. The content type on the line
        ' above declares UTF-8, and the body is decoded as UTF-8 for the log further down.
        httpRequest.Method = "POST"
        ' When the time runs out, GetRequestStream or GetResponse throws a WebException without a
        ' Response. That case is handled in the WebException branch and logs only the exception
        ' message.
        httpRequest.Timeout = _requestTimeout
        ' The SOAPAction header names the operation for the service. Its value is also read back
        ' later to build the endpoint text used in the request log.
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/Echo")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_echo_SendB2B

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        ' Keeps the template's whitespace nodes, so the document handed to the signing step and
        ' the one saved afterwards keep the template's exact layout. Whitespace text is part of
        ' the content an XML signature digests, so dropping it would change what gets signed.
        xmlRequest.PreserveWhitespace = True
        ' The template comes from the project resources. Each element name looked up below must
        ' exist in it with exactly that prefix; otherwise Item(0) returns Nothing and the
        ' assignment throws outside any Try, so the exception reaches the caller.
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        ' GetElementsByTagName with one string argument matches the qualified name, prefix
        ' included, so the template must write wsu:Created literally. The format string gives the
        ' UTC time with milliseconds and a literal trailing Z.
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        ' Expires is five minutes after Created, and both come from one reading of the clock. A
        ' Created time part of 10:00:00.000 gives an Expires time part of 10:05:00.000.
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        ' Export with X509ContentType.Cert yields only the public certificate in DER form, never
        ' the private key. Its Base64 text becomes the BinarySecurityToken the server can check
        ' the signature against.
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' The MessageID line above writes a new GUID in its default 36-character hyphenated form,
        ' so no two calls share an ID. SupplierID here is the company ID behind the fixed 9934:
        ' prefix.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId
        ' The caller's text is stored as-is. InnerText escapes markup characters, so a text
        ' containing < or & still yields valid XML, and the reply check below compares against the
        ' original unescaped string.
        xmlRequest.GetElementsByTagName("v0:Echo").Item(0).InnerText = echoPoruka

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            ' At this point xmlRequest is the document returned by
            ' FinaMsgSignature.CreateRequestSignature, not the one filled above. Every field must
            ' be set before that call; anything changed afterwards would still be sent, but the
            ' signing step would never have seen it.
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            ' These bytes are both what is posted and the source of the logged text, so the log
            ' shows exactly the signed message that went out.
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            ' The request is logged before it is sent, so a call that fails during transmission
            ' still leaves its signed request in the log.
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                ' Writing the body to the request stream sends it, and closing the stream through
                ' Using ends the upload before GetResponse waits for the reply.
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    ' Only a success status reaches this line. GetResponse throws a WebException
                    ' for HTTP error statuses, and their body is then read in the WebException
                    ' branch instead.
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            ' A reply that isn't well-formed XML throws here and ends in the general Exception
            ' branch with the communication message, even though ServiceResponseRaw and the log
            ' already hold that reply.
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("Echo", "http://fina.hr/eracun/b2b/pki/Echo/v0.1").Count <> 0 Then
                ' Both the element and its exact text are required; a reply with the element but
                ' different text falls through to the failure below. The lookup uses local name
                ' plus namespace URI, so whatever prefix the reply uses doesn't matter.
                If xmlResponse.GetElementsByTagName("Echo", "http://fina.hr/eracun/b2b/pki/Echo/v0.1").Item(0).InnerText = echoPoruka Then
                    Return True
                End If
            End If

            ' Reached for any well-formed reply that did not echo the text back, including a
            ' fault-like body returned with a success status.
            _errorMessage = "GREŠKA: Server nije potvrdio dostupnost servisa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                ' For an HTTP error status, such as a SOAP fault sent with status 500, the
                ' server's body is still available and is read into ServiceResponseRaw so callers
                ' can inspect the fault. A timeout or a refused connection has no Response, and
                ' only the exception message is logged.
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            ' The reply in this branch is logged against the bare request URL, because the
            ' endpoint text that includes SOAPAction is declared only inside the Try. ErrorMessage
            ' keeps the general communication text, while the exception's own message goes only to
            ' the log.
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            ' Catches everything else thrown inside the Try: signing errors, stream errors and XML
            ' parse errors of the reply all end here with the same communication message.
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sends one e-invoice. The UBL document in eRacunXml is signed with the same certificate,
    ''' Base64-encoded and embedded in the envelope, and then the envelope itself is signed and
    ''' posted. Returns True when the reply contains an InvoiceID in the SendB2BOutgoingInvoice
    ''' namespace; the assigned ID has to be read from ServiceResponseRaw. supplierInvoiceID and
    ''' buyerID are not checked for emptiness and go into the envelope as given.
    ''' </summary>
    Public Function SendB2BOutgoingInvoice(eRacunXml As String, supplierInvoiceID As String, buyerID As String, Optional additionalBuyerID As String = "") As Boolean

        ' Same sending-service path as Echo; only the SOAPAction and the template differ.
        Dim requestUrl = _serviceUrl & "SendB2BOutgoingInvoicePKIWebService/services/SendB2BOutgoingInvoicePKIWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** SendB2BOutgoingInvoice")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        ' The certificate is loaded before any XML is built, so a bad certificate file stops the
        ' call without touching the invoice.
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        ' This SOAPAction selects the send operation on the same endpoint that Echo uses.
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/SendB2BOutgoingInvoice")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_SendB2BOutgoingInvoice

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        ' This template must contain the ns5 and ns3 elements looked up below, including
        ' ns3:B2BOutgoingInvoiceEnvelope, which serves as the parent for the optional buyer
        ' element and the embedded invoice.
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        ' Timestamp, validity window and token are set exactly as in Echo; between operations only
        ' the body elements differ.
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("ns5:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' Lookups match the qualified name, so these ns5 and ns3 prefixes must match this
        ' template, which uses different prefixes from the v01/v0 ones in the other templates.
        xmlRequest.GetElementsByTagName("ns5:SupplierID").Item(0).InnerText = "9934:" & _companyId
        ' A fixed value written on every send, whatever the invoice content.
        ' SendB2BOutgoingInvoiceReporting holds an identical string, so the two have to be changed
        ' together.
        xmlRequest.GetElementsByTagName("ns3:SpecificationIdentifier").Item(0).InnerText = "urn:cen.eu:en16931:2017#compliant#urn:mfin.gov.hr:cius-2025:1.0#conformant#urn:mfin.gov.hr:ext-2025:1.0"
        xmlRequest.GetElementsByTagName("ns3:SupplierInvoiceID").Item(0).InnerText = supplierInvoiceID
        ' The buyer gets the same 9934: prefix as the supplier, so a buyerID of 98765432109 is
        ' sent as 9934:98765432109; the caller passes it without the prefix.
        xmlRequest.GetElementsByTagName("ns3:BuyerID").Item(0).InnerText = "9934:" & buyerID

        ' AdditionalBuyerID is added only when given, with the HR99: prefix, so 123 becomes
        ' HR99:123. It is appended to the envelope element before the invoice element is added
        ' further down, so in the output it comes before InvoiceEnvelope or CreditNoteEnvelope.
        If Not String.IsNullOrEmpty(additionalBuyerID) Then
            Dim parentElement = CType(xmlRequest.GetElementsByTagName("ns3:B2BOutgoingInvoiceEnvelope").Item(0), XmlElement)
            ' CreateElement with a prefix and a namespace builds an element that serializes as
            ' ns3:AdditionalBuyerID in the SendB2BOutgoingInvoice namespace. If the template binds
            ' ns3 to a different namespace, the serializer adds a local declaration on the new
            ' element.
            Dim additionalBuyerIDElement = xmlRequest.CreateElement("ns3", "AdditionalBuyerID", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1")
            additionalBuyerIDElement.InnerText = "HR99:" & additionalBuyerID
            ' Dodavanje u XML dokument
            parentElement.AppendChild(additionalBuyerIDElement)
        End If

        ' Invoice signing runs in its own Try, separate from transport, so ErrorMessage shows
        ' which part failed. An eRacunXml that isn't well-formed XML also ends up in this block's
        ' handler.
        Try

            'Potpisivanje eRacuna
            Dim eRacunDoc = New XmlDocument()
            ' The invoice is parsed only to learn its document name. The bytes given to the signer
            ' come from the original string, not from this parsed copy.
            eRacunDoc.LoadXml(eRacunXml)

            ' LastChild is the last top-level node, which is the root element when nothing follows
            ' it; a trailing comment would give "#comment" instead. Name includes any prefix, so
            ' only an unprefixed root named CreditNote matches the test below.
            Dim ublDocumentName = eRacunDoc.LastChild.Name ' "CreditNote" za Kreditno zaduženje
            ' The signer gets the certificate and the document name, and the same name then picks
            ' the envelope element below.
            Dim signer = New FinaUblSigner.UBLSigner(certificate, ublDocumentName)

            ' The caller's string is converted to UTF-8 bytes for the signer, and the signer
            ' returns the signed document as a new byte array.
            Dim ublFileContentByteArray = System.Text.Encoding.UTF8.GetBytes(eRacunXml)
            Dim ublSignedFileContentByteArray = signer.SignUBLDocument(ublFileContentByteArray)

            ' The signed text replaces the caller's value only inside this method. It is also
            ' written to a log file named eRacun_signed.xml, where it can be inspected.
            eRacunXml = System.Text.Encoding.UTF8.GetString(ublSignedFileContentByteArray)
            _logger.WriteLogFile("eRacun_signed.xml", eRacunXml)

            ' The Base64 text is taken from the signed bytes themselves, not from the decoded
            ' string, so the embedded invoice carries exactly the bytes the signer produced.
            Dim eRacunBase64 = Convert.ToBase64String(ublSignedFileContentByteArray)
            ' The same envelope parent the AdditionalBuyerID step used; the invoice element is
            ' appended after whatever that step and the template left in it.
            Dim parentElement = CType(xmlRequest.GetElementsByTagName("ns3:B2BOutgoingInvoiceEnvelope").Item(0), XmlElement)

            ' Only a document named exactly CreditNote goes into CreditNoteEnvelope. Any other
            ' name, such as Invoice, goes into InvoiceEnvelope; both elements use the
            ' SendB2BOutgoingInvoice namespace.
            If ublDocumentName = "CreditNote" Then
                Dim newElement = xmlRequest.CreateElement("ns3", "CreditNoteEnvelope", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1")
                newElement.InnerText = eRacunBase64
                ' Dodavanje u XML dokument
                parentElement.AppendChild(newElement)
            Else
                Dim newElement = xmlRequest.CreateElement("ns3", "InvoiceEnvelope", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1")
                newElement.InnerText = eRacunBase64
                ' Dodavanje u XML dokument
                parentElement.AppendChild(newElement)
            End If

        Catch ex As Exception

            ' Any exception in the block above, whether from parsing, signing or building the
            ' envelope, ends the call here, and no request is sent.
            _errorMessage = "GREŠKA: Došlo je do greške prilikom potpisa XML-a računa!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            ' From here the flow matches Echo: the filled envelope, which now includes the
            ' embedded signed invoice, is signed by FinaMsgSignature, saved to bytes, logged and
            ' posted.
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("InvoiceID", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1").Count <> 0 Then
                ' Success means an InvoiceID element in the SendB2BOutgoingInvoice namespace
                ' appears anywhere in the reply. Its value stays in ServiceResponseRaw for the
                ' caller to extract.
                Return True
            End If

            ' The fallback text can be replaced in two steps: AckStatusText from the shared
            ' components namespace replaces it first, and an ErrorMessage in the operation's
            ' namespace then replaces that. A reply with both reports the ErrorMessage text; a
            ' reply with neither keeps this fallback.
            _errorMessage = "GREŠKA: Server nije vratio InvoiceID računa. Slanje e-računa nije uspjelo!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            If xmlResponse.GetElementsByTagName("ErrorMessage", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("ErrorMessage", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1").Item(0).InnerText
            End If
            ' Logged once, with whichever of the three texts was set last.
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                ' As in Echo, a fault body sent with an error status is kept in ServiceResponseRaw
                ' so the caller can read the server's reason.
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            ' Signing of the envelope, saving, and parsing of the reply all share this message, so
            ' the log entry written next is the only way to tell them apart.
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same flow as SendB2BOutgoingInvoice, but with its own template and SOAPAction. The optional
    ''' elements and the reply checks are tied to the SendB2BOutgoingInvoiceReporting namespace.
    ''' Keeping that namespace consistent matters, because the InvoiceID test only matches elements
    ''' in this exact namespace.
    ''' </summary>
    Public Function SendB2BOutgoingInvoiceReporting(eRacunXml As String, supplierInvoiceID As String, buyerID As String, Optional additionalBuyerID As String = "") As Boolean

        ' Posts to the same sending-service path as SendB2BOutgoingInvoice; the operation is told
        ' apart by SOAPAction and body.
        Dim requestUrl = _serviceUrl & "SendB2BOutgoingInvoicePKIWebService/services/SendB2BOutgoingInvoicePKIWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** SendB2BOutgoingInvoiceReporting")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2g/SendB2BOutgoingInvoiceReporting")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_SendB2BOutgoingInvoiceReporting

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        ' The reporting template must hold the same ns5 and ns3 elements as the sending template,
        ' including ns3:B2BOutgoingInvoiceEnvelope, because the lookups below are identical.
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("ns5:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        xmlRequest.GetElementsByTagName("ns5:SupplierID").Item(0).InnerText = "9934:" & _companyId
        ' Same fixed specification identifier as in SendB2BOutgoingInvoice; the two copies must be
        ' changed together.
        xmlRequest.GetElementsByTagName("ns3:SpecificationIdentifier").Item(0).InnerText = "urn:cen.eu:en16931:2017#compliant#urn:mfin.gov.hr:cius-2025:1.0#conformant#urn:mfin.gov.hr:ext-2025:1.0"
        xmlRequest.GetElementsByTagName("ns3:SupplierInvoiceID").Item(0).InnerText = supplierInvoiceID
        ' Buyer identifier with the 9934: prefix, as in the sending method.
        xmlRequest.GetElementsByTagName("ns3:BuyerID").Item(0).InnerText = "9934:" & buyerID

        ' Optional AdditionalBuyerID, prefixed HR99: and placed ahead of the invoice element,
        ' exactly as in the sending method.
        If Not String.IsNullOrEmpty(additionalBuyerID) Then
            Dim parentElement = CType(xmlRequest.GetElementsByTagName("ns3:B2BOutgoingInvoiceEnvelope").Item(0), XmlElement)
            ' Created in the reporting namespace rather than the sending one, matching this
            ' operation's template.
            Dim additionalBuyerIDElement = xmlRequest.CreateElement("ns3", "AdditionalBuyerID", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1")
            additionalBuyerIDElement.InnerText = "HR99:" & additionalBuyerID
            ' Dodavanje u XML dokument
            parentElement.AppendChild(additionalBuyerIDElement)
        End If

        Try

            'Potpisivanje eRacuna
            Dim eRacunDoc = New XmlDocument()
            eRacunDoc.LoadXml(eRacunXml)

            ' The root name again decides between CreditNoteEnvelope and InvoiceEnvelope, with the
            ' same LastChild and prefix rules as in the sending method.
            Dim ublDocumentName = eRacunDoc.LastChild.Name ' "CreditNote" za Kreditno zaduženje
            Dim signer = New FinaUblSigner.UBLSigner(certificate, ublDocumentName)

            Dim ublFileContentByteArray = System.Text.Encoding.UTF8.GetBytes(eRacunXml)
            Dim ublSignedFileContentByteArray = signer.SignUBLDocument(ublFileContentByteArray)

            eRacunXml = System.Text.Encoding.UTF8.GetString(ublSignedFileContentByteArray)
            ' Uses the same eRacun_signed.xml file name as the sending method, so either method's
            ' signed invoice lands under one name.
            _logger.WriteLogFile("eRacun_signed.xml", eRacunXml)

            Dim eRacunBase64 = Convert.ToBase64String(ublSignedFileContentByteArray)
            Dim parentElement = CType(xmlRequest.GetElementsByTagName("ns3:B2BOutgoingInvoiceEnvelope").Item(0), XmlElement)

            If ublDocumentName = "CreditNote" Then
                ' The credit note element also carries the reporting namespace; the signed bytes
                ' are embedded as Base64 just as when sending.
                Dim newElement = xmlRequest.CreateElement("ns3", "CreditNoteEnvelope", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1")
                newElement.InnerText = eRacunBase64
                ' Dodavanje u XML dokument
                parentElement.AppendChild(newElement)
            Else
                Dim newElement = xmlRequest.CreateElement("ns3", "InvoiceEnvelope", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1")
                newElement.InnerText = eRacunBase64
                ' Dodavanje u XML dokument
                parentElement.AppendChild(newElement)
            End If

        Catch ex As Exception

            ' A signing or envelope error ends the call here, before any request is built or sent.
            _errorMessage = "GREŠKA: Došlo je do greške prilikom potpisa XML-a računa!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("InvoiceID", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1").Count <> 0 Then
                ' Only an InvoiceID in the reporting namespace counts as success; an InvoiceID in
                ' the sending namespace would not match this lookup.
                Return True
            End If

            ' Same order of precedence as in the sending method, with ErrorMessage looked up in
            ' the reporting namespace: it outranks AckStatusText, which outranks this fallback
            ' text.
            _errorMessage = "GREŠKA: Server nije vratio InvoiceID računa. Slanje e-računa nije uspjelo!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            If xmlResponse.GetElementsByTagName("ErrorMessage", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("ErrorMessage", "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Asks the sending service for the status of an outgoing invoice, named by the supplier's own
    ''' invoice number and year. True means the reply carries a StatusCode in the shared components
    ''' namespace; the status itself has to be read from ServiceResponseRaw.
    ''' </summary>
    Public Function GetB2BOutgoingInvoiceStatus(supplierInvoiceID As String, invoiceYear As String) As Boolean

        Dim requestUrl = _serviceUrl & "SendB2BOutgoingInvoicePKIWebService/services/SendB2BOutgoingInvoicePKIWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BOutgoingInvoiceStatus")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' The shared settings are checked first, so a missing URL is reported before a missing
        ' invoice number.
        If String.IsNullOrEmpty(supplierInvoiceID) Then
            _errorMessage = "GREŠKA: Nije naveden supplierInvoiceID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' The year only has to be non-empty and is sent as given; no format or range is checked,
        ' so a two-digit and a four-digit year both pass unchanged.
        If String.IsNullOrEmpty(invoiceYear) Then
            _errorMessage = "GREŠKA: Nije navedena godina izdavanja računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BOutgoingInvoiceStatus")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BOutgoingInvoiceStatus

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' This operation names the company as SupplierID and, like Echo, uses the v01/v0 prefixes
        ' rather than the ns prefixes of the send templates.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId
        xmlRequest.GetElementsByTagName("v0:SupplierInvoiceID").Item(0).InnerText = supplierInvoiceID
        ' Invoice number and year go into the template's v0 elements unchanged.
        xmlRequest.GetElementsByTagName("v0:InvoiceYear").Item(0).InnerText = invoiceYear

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("StatusCode", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                ' Any StatusCode element in the components namespace counts, wherever it appears
                ' in the reply.
                Return True
            End If

            ' Unlike the send methods, no operation-specific ErrorMessage element is consulted;
            ' only AckStatusText can replace this text.
            _errorMessage = "GREŠKA: Server nije vratio status izlaznog računa!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Availability test for the second service, the one used for lists, retrievals, status
    ''' changes, receiver lookup and FiskStatus queries. It mirrors Echo but names the company as
    ''' BuyerID and checks the echoed text in the EchoBuyer namespace.
    ''' </summary>
    Public Function EchoBuyer(echoPoruka As String) As Boolean

        ' Every remaining operation in the class posts to this second service path.
        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** EchoBuyer")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/EchoBuyer")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_echo_B2BWSFIN

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' The company is sent as BuyerID here, with the same 9934: prefix used elsewhere for
        ' SupplierID.
        xmlRequest.GetElementsByTagName("v01:BuyerID").Item(0).InnerText = "9934:" & _companyId
        xmlRequest.GetElementsByTagName("v0:Echo").Item(0).InnerText = echoPoruka

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("Echo", "http://fina.hr/eracun/b2b/EchoBuyer/v0.1").Count <> 0 Then
                ' The same exact-text rule as Echo, applied to the EchoBuyer namespace.
                If xmlResponse.GetElementsByTagName("Echo", "http://fina.hr/eracun/b2b/EchoBuyer/v0.1").Item(0).InnerText = echoPoruka Then
                    Return True
                End If
            End If

            _errorMessage = "GREŠKA: Server nije potvrdio dostupnost servisa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Lists invoices received by the company, filtered by status code, by a date range, or by
    ''' both. Dates are taken as dd.MM.yyyy and sent as yyyy-MM-dd. True means the reply holds a
    ''' B2BIncomingInvoiceList element, even one with no entries; the list itself is in
    ''' ServiceResponseRaw.
    ''' </summary>
    Public Function GetB2BIncomingInvoiceList(Optional invoiceStatusCode As String = "", Optional dateFrom As String = "", Optional dateTo As String = "") As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BIncomingInvoiceList")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' At least one criterion must be given; with none, the call stops before the certificate
        ' is loaded. A status code alone passes, and so does a date pair alone.
        If String.IsNullOrEmpty(invoiceStatusCode) And String.IsNullOrEmpty(dateFrom) And String.IsNullOrEmpty(dateTo) Then
            _errorMessage = "GREŠKA: Potreban je barem jedan kriterij za dohvat liste računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' The call is refused when exactly one of dateFrom and dateTo is given. Both set, or both
        ' empty, passes.
        If String.IsNullOrEmpty(dateFrom) <> String.IsNullOrEmpty(dateTo) Then
            _errorMessage = "GREŠKA: Neispravan raspon datuma za dohvat liste računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BIncomingInvoiceList")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BIncomingInvoiceList

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' The company is the BuyerID here, since the list covers invoices it received.
        xmlRequest.GetElementsByTagName("v01:BuyerID").Item(0).InnerText = "9934:" & _companyId

        ' The template's v01:Filter is the parent for the optional criteria. The status is
        ' appended before the date range, so when both are given InvoiceStatus comes before
        ' DateRange.
        Dim filterElement = CType(xmlRequest.GetElementsByTagName("v01:Filter").Item(0), XmlElement)

        If Not String.IsNullOrEmpty(invoiceStatusCode) Then
            ' Built in the shared components namespace with the v01 prefix, with StatusCode nested
            ' inside InvoiceStatus.
            Dim invoiceStatusElement = xmlRequest.CreateElement("v01", "InvoiceStatus", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            Dim statusCodeElement = xmlRequest.CreateElement("v01", "StatusCode", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            statusCodeElement.InnerText = invoiceStatusCode
            invoiceStatusElement.AppendChild(statusCodeElement)
            filterElement.AppendChild(invoiceStatusElement)
        End If

        ' After the pairing check, the two dates are either both set or both empty, so this is
        ' true exactly when a range was requested.
        If Not String.IsNullOrEmpty(dateFrom) And Not String.IsNullOrEmpty(dateTo) Then
            Dim dateRangeElement = xmlRequest.CreateElement("v01", "DateRange", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            Dim fromElement = xmlRequest.CreateElement("v01", "From", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            Dim toElement = xmlRequest.CreateElement("v01", "To", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")

            'Format datuma se pretvara u format koji zahtjeva Fina(yyyy-MM-dd)
            Dim dateFromOld As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' ParseExact needs a two-digit day, a two-digit month and a four-digit year separated
            ' by dots. Any other shape throws FormatException, and since this runs before the Try,
            ' the exception reaches the caller. The date is then written year first, with dashes.
            fromElement.InnerText = dateFromOld.ToString("yyyy-MM-dd")

            Dim dateToOld As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' The end date goes through the same conversion. Nothing compares it with the start
            ' date, so a reversed range is sent as given.
            toElement.InnerText = dateToOld.ToString("yyyy-MM-dd")

            dateRangeElement.AppendChild(fromElement)
            dateRangeElement.AppendChild(toElement)
            ' DateRange holds From then To and is appended last to Filter.
            filterElement.AppendChild(dateRangeElement)
        End If

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("B2BIncomingInvoiceList", "http://fina.hr/eracun/b2b/sync/GetB2BIncomingInvoiceList/v0.1").Count <> 0 Then
                ' The list element in the GetB2BIncomingInvoiceList sync namespace is enough; an
                ' empty list still returns True.
                Return True
            End If

            ' Only AckStatusText can replace this fallback text.
            _errorMessage = "GREŠKA: Server nije vratio listu ulaznih računa!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Fetches one received invoice by the InvoiceID the service assigned. True when the reply
    ''' contains B2BIncomingInvoice in its sync namespace; the invoice content is taken from
    ''' ServiceResponseRaw.
    ''' </summary>
    Public Function GetB2BIncomingInvoice(invoiceID As String) As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BIncomingInvoice")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' An empty ID is refused before the certificate is loaded; any other value is sent
        ' unchanged.
        If String.IsNullOrEmpty(invoiceID) Then
            _errorMessage = "GREŠKA: Neispravan InvoiceID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BIncomingInvoice")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BIncomingInvoice

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' BuyerID, since the company is the receiver of this invoice.
        xmlRequest.GetElementsByTagName("v01:BuyerID").Item(0).InnerText = "9934:" & _companyId
        ' Only the first v0:InvoiceID in the template is filled.
        xmlRequest.GetElementsByTagName("v0:InvoiceID").Item(0).InnerText = invoiceID

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("B2BIncomingInvoice", "http://fina.hr/eracun/b2b/sync/GetB2BIncomingInvoice/v0.1").Count <> 0 Then
                ' Presence of the invoice element alone decides success; the document inside it is
                ' not read here.
                Return True
            End If

            ' If the reply carries AckStatusText, its text replaces this generic message.
            _errorMessage = "GREŠKA: Server nije vratio e-račun za traženi invoiceID!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sets the company's processing status on a received invoice, with an optional reason code and
    ''' note. Unlike the fetch methods, success is judged by absence: any well-formed reply without
    ''' an ErrorMessage element in the components namespace returns True.
    ''' </summary>
    Public Function ChangeB2BIncomingInvoiceStatus(invoiceID As String, statusCode As String, Optional codeReason As String = "", Optional note As String = "") As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** ChangeB2BIncomingInvoiceStatus")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        If String.IsNullOrEmpty(invoiceID) Then
            _errorMessage = "GREŠKA: Neispravan InvoiceID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Both the invoice ID and the new status code are required; codeReason and note may be
        ' left empty.
        If String.IsNullOrEmpty(statusCode) Then
            _errorMessage = "GREŠKA: Neispravan StatusCode računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/ChangeB2BIncomingInvoiceStatus")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_ChangeB2BIncomingInvoiceStatus

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        xmlRequest.GetElementsByTagName("v01:BuyerID").Item(0).InnerText = "9934:" & _companyId
        xmlRequest.GetElementsByTagName("v0:InvoiceID").Item(0).InnerText = invoiceID
        ' StatusCode fills the template's existing element. CodeReason and Note are created only
        ' when given, and are appended to v01:InvoiceStatus after its existing children, with the
        ' reason before the note.
        xmlRequest.GetElementsByTagName("v01:StatusCode").Item(0).InnerText = statusCode

        Dim invoiceStatusElement = CType(xmlRequest.GetElementsByTagName("v01:InvoiceStatus").Item(0), XmlElement)

        ' An empty reason adds no element at all, rather than an empty element.
        If Not String.IsNullOrEmpty(codeReason) Then
            Dim codeReasonElement = xmlRequest.CreateElement("v01", "CodeReason", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            codeReasonElement.InnerText = codeReason
            invoiceStatusElement.AppendChild(codeReasonElement)
        End If

        ' The note is added after any reason, so when both are given CodeReason comes before Note.
        If Not String.IsNullOrEmpty(note) Then
            Dim noteElement = xmlRequest.CreateElement("v01", "Note", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            noteElement.InnerText = note
            invoiceStatusElement.AppendChild(noteElement)
        End If

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("ErrorMessage", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count = 0 Then
                ' Success by absence: a reply without an ErrorMessage element in the components
                ' namespace passes, so a reply body that holds no such element at all also returns
                ' True.
                Return True
            End If

            ' Reached only when an ErrorMessage element exists. The reported text comes from
            ' AckStatusText when present; otherwise this fallback is used.
            _errorMessage = "GREŠKA: Server nije vratio potvrdu promjene statusa računa!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Counterpart of GetB2BIncomingInvoiceList for invoices the company sent. The criteria rules
    ''' and date conversion are the same, but the company is the SupplierID and success needs
    ''' B2BOutgoingInvoiceList in its own sync namespace.
    ''' </summary>
    Public Function GetB2BOutgoingInvoiceList(Optional invoiceStatusCode As String = "", Optional dateFrom As String = "", Optional dateTo As String = "") As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BOutgoingInvoiceList")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' Same rule as the incoming list: at least one of status code, start date or end date must
        ' be given.
        If String.IsNullOrEmpty(invoiceStatusCode) And String.IsNullOrEmpty(dateFrom) And String.IsNullOrEmpty(dateTo) Then
            _errorMessage = "GREŠKA: Potreban je barem jedan kriterij za dohvat liste računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' As in the incoming list, the call is refused when exactly one of dateFrom and dateTo is
        ' given.
        If String.IsNullOrEmpty(dateFrom) <> String.IsNullOrEmpty(dateTo) Then
            _errorMessage = "GREŠKA: Neispravan raspon datuma za dohvat liste računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BOutgoingInvoiceList")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BOutgoingInvoiceList

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' SupplierID, since these are invoices the company issued.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId

        ' Filter children are appended in the same order as for incoming lists: status first, then
        ' the date range.
        Dim filterElement = CType(xmlRequest.GetElementsByTagName("v01:Filter").Item(0), XmlElement)

        If Not String.IsNullOrEmpty(invoiceStatusCode) Then
            Dim invoiceStatusElement = xmlRequest.CreateElement("v01", "InvoiceStatus", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            Dim statusCodeElement = xmlRequest.CreateElement("v01", "StatusCode", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            statusCodeElement.InnerText = invoiceStatusCode
            invoiceStatusElement.AppendChild(statusCodeElement)
            filterElement.AppendChild(invoiceStatusElement)
        End If

        If Not String.IsNullOrEmpty(dateFrom) And Not String.IsNullOrEmpty(dateTo) Then
            Dim dateRangeElement = xmlRequest.CreateElement("v01", "DateRange", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            Dim fromElement = xmlRequest.CreateElement("v01", "From", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")
            Dim toElement = xmlRequest.CreateElement("v01", "To", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1")

            'Format datuma se pretvara u format koji zahtjeva Fina(yyyy-MM-dd)
            Dim dateFromOld As Date = Date.ParseExact(dateFrom, "dd.MM.yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' The same strict dd.MM.yyyy parse as for the incoming list; a malformed date throws
            ' to the caller because this runs outside the Try.
            fromElement.InnerText = dateFromOld.ToString("yyyy-MM-dd")

            Dim dateToOld As Date = Date.ParseExact(dateTo, "dd.MM.yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' The end date is converted the same way and is not compared with the start date.
            toElement.InnerText = dateToOld.ToString("yyyy-MM-dd")

            dateRangeElement.AppendChild(fromElement)
            dateRangeElement.AppendChild(toElement)
            filterElement.AppendChild(dateRangeElement)
        End If

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("B2BOutgoingInvoiceList", "http://fina.hr/eracun/b2b/sync/GetB2BOutgoingInvoiceList/v0.1").Count <> 0 Then
                ' An empty list element still counts as success; the entries are read from
                ' ServiceResponseRaw.
                Return True
            End If

            _errorMessage = "GREŠKA: Server nije vratio listu izlaznih računa!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Fetches one sent invoice by its service-assigned InvoiceID, with the company as SupplierID.
    ''' True when B2BOutgoingInvoice appears in its sync namespace.
    ''' </summary>
    Public Function GetB2BOutgoingInvoice(invoiceID As String) As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BOutgoingInvoice")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' An empty ID stops the call before the certificate is loaded.
        If String.IsNullOrEmpty(invoiceID) Then
            _errorMessage = "GREŠKA: Neispravan InvoiceID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BOutgoingInvoice")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BOutgoingInvoice

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' SupplierID, whereas GetB2BIncomingInvoice sends BuyerID; the rest of the body has the
        ' same shape.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId
        xmlRequest.GetElementsByTagName("v0:InvoiceID").Item(0).InnerText = invoiceID

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("B2BOutgoingInvoice", "http://fina.hr/eracun/b2b/sync/GetB2BOutgoingInvoice/v0.1").Count <> 0 Then
                ' Presence of the invoice element decides success; its content stays in
                ' ServiceResponseRaw.
                Return True
            End If

            _errorMessage = "GREŠKA: Server nije vratio e-račun za traženi invoiceID!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reports a payment status on a sent invoice. The invoice is named either by the service's
    ''' InvoiceID or by the supplier's own number plus year, and the InvoiceID wins when both are
    ''' given. The payment date is taken as dd.MM.yyyy and sent as yyyy-MM-dd, the amount is sent
    ''' with two decimals, and success is judged by the absence of an ErrorMessage element, as for
    ''' incoming status changes.
    ''' </summary>
    Public Function ChangeB2BOutgoingInvoiceStatus(invoiceID As String, supplierInvoiceID As String, invoiceYear As String, statusCode As String, payedDate As String, payedAmount As Double, paymentMeansCode As String) As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** ChangeB2BOutgoingInvoiceStatus")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' At least one identifier is required, so with both empty the call stops here. After this
        ' and the pairing check, three input shapes remain: ID only; supplier number with year; or
        ' all three, in which case the ID is used and the supplier number and year are not sent.
        If String.IsNullOrEmpty(invoiceID) And String.IsNullOrEmpty(supplierInvoiceID) Then
            _errorMessage = "GREŠKA: Neispravan parametar InvoiceID!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' supplierInvoiceID and invoiceYear must come together or not at all. With only invoiceID
        ' given, both are empty and the check passes. supplierInvoiceID without a year fails.
        If String.IsNullOrEmpty(supplierInvoiceID) <> String.IsNullOrEmpty(invoiceYear) Then
            _errorMessage = "GREŠKA: Potrebna su oba parametra: supplierInvoiceID i invoiceYear!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' The status code is mandatory and is written into the template's existing v01:StatusCode.
        If String.IsNullOrEmpty(statusCode) Then
            _errorMessage = "GREŠKA: Neispravan parametar StatusCode!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' payedDate only has to be non-empty here; its format is checked when it is parsed further
        ' down.
        If String.IsNullOrEmpty(payedDate) Then
            _errorMessage = "GREŠKA: Neispravan parametar PayedDate!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        If String.IsNullOrEmpty(payedAmount) Then
            _errorMessage = "GREŠKA: Neispravan parametar PayedAmount!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' The payment means code is mandatory and is sent unchanged.
        If String.IsNullOrEmpty(paymentMeansCode) Then
            _errorMessage = "GREŠKA: Neispravan parametar PaymentMeansCode!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_ChangeB2BOutgoingInvoiceStatus

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' The company is the SupplierID, since it issued the invoice.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId

        ' Parent for the identifier block. PrependChild puts the chosen block before everything
        ' the template already holds in B2BOutgoingInvoiceStatus, so the identifier always comes
        ' first.
        Dim b2bOutgoingInvoiceStatusElement = CType(xmlRequest.GetElementsByTagName("v0:B2BOutgoingInvoiceStatus").Item(0), XmlElement)

        ' A non-empty invoiceID selects FinaInvoice carrying just the ID. Otherwise the checks
        ' above guarantee that supplierInvoiceID and invoiceYear are both set for the
        ' SupplierInvoice block.
        If Not String.IsNullOrEmpty(invoiceID) Then
            Dim finaInvoiceElement = xmlRequest.CreateElement("v0", "FinaInvoice", "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus/v0.1")
            Dim invoiceIDElement = xmlRequest.CreateElement("v0", "InvoiceID", "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus/v0.1")
            invoiceIDElement.InnerText = invoiceID
            finaInvoiceElement.AppendChild(invoiceIDElement)
            b2bOutgoingInvoiceStatusElement.PrependChild(finaInvoiceElement)
        Else
            ' SupplierInvoiceID comes before InvoiceYear inside SupplierInvoice, both with the v0
            ' prefix in the ChangeB2BOutgoingInvoiceStatus namespace.
            Dim supplierInvoiceElement = xmlRequest.CreateElement("v0", "SupplierInvoice", "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus/v0.1")
            Dim supplierInvoiceIDElement = xmlRequest.CreateElement("v0", "SupplierInvoiceID", "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus/v0.1")
            Dim invoiceYearElement = xmlRequest.CreateElement("v0", "InvoiceYear", "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus/v0.1")
            supplierInvoiceIDElement.InnerText = supplierInvoiceID
            invoiceYearElement.InnerText = invoiceYear
            supplierInvoiceElement.AppendChild(supplierInvoiceIDElement)
            supplierInvoiceElement.AppendChild(invoiceYearElement)
            b2bOutgoingInvoiceStatusElement.PrependChild(supplierInvoiceElement)
        End If

        ' The status code is written after the identifier block is in place; this lookup doesn't
        ' depend on the block.
        xmlRequest.GetElementsByTagName("v01:StatusCode").Item(0).InnerText = statusCode

        Dim payedDateTime As Date = Date.ParseExact(payedDate, "dd.MM.yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        ' ParseExact needs exactly dd.MM.yyyy; any other shape throws FormatException outside the
        ' Try, which reaches the caller. The parsed date is written year first, with dashes.
        xmlRequest.GetElementsByTagName("v01:PayedDate").Item(0).InnerText = payedDateTime.ToString("yyyy-MM-dd")

        ' The F format with the invariant culture gives two decimals and a dot separator whatever
        ' the machine's locale: 1234.5 is sent as 1234.50, and 99.999 rounds to 100.00.
        xmlRequest.GetElementsByTagName("v01:PayedAmount").Item(0).InnerText = payedAmount.ToString("F", CultureInfo.InvariantCulture)
        ' Sent unchanged into the template's v01:PaymentMeansCode.
        xmlRequest.GetElementsByTagName("v01:PaymentMeansCode").Item(0).InnerText = paymentMeansCode


        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("ErrorMessage", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count = 0 Then
                ' As for incoming status changes, success means no ErrorMessage element in the
                ' components namespace.
                Return True
            End If

            ' AckStatusText replaces this text when the reply carries it; the ErrorMessage
            ' element's own text is not used.
            _errorMessage = "GREŠKA: Server nije vratio potvrdu promjene statusa računa!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Checks whether a company, named by its OIB, is registered as a receiver, and returns a
    ''' three-way code instead of a flag. 0 means the reply has a BusinessBranchList and at least
    ''' one BusinessBranch, 1 means the list is present but has no branch, and 2 covers every
    ''' failure, from missing settings to communication errors.
    ''' </summary>
    Public Function GetReceiverList(oib As String) As Integer

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetReceiverList")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return 2

        ' Failures before any request also return 2, so a caller can tell a bad parameter from a
        ' server error only by reading ErrorMessage.
        If String.IsNullOrEmpty(oib) Then
            _errorMessage = "GREŠKA: Neispravan parametar OIB!"
            _logger.AppendLogMessage(_errorMessage)
            Return 2
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return 2
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetReceiverList")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetReceiverList

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' The calling company is the SupplierID, with the usual 9934: prefix.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId
        ' SearchField is fixed to OIB, and SearchValue gets the HR prefix, so an oib of
        ' 12345678901 is sent as HR12345678901. This prefix differs from the 9934: used for
        ' SupplierID.
        xmlRequest.GetElementsByTagName("v01:SearchField").Item(0).InnerText = "OIB"
        xmlRequest.GetElementsByTagName("v01:SearchValue").Item(0).InnerText = "HR" & oib

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("BusinessBranchList", "http://fina.hr/eracun/b2b/sync/GetReceiverList/v0.1").Count <> 0 Then
                ' A BusinessBranch element anywhere in the reply, in the sync namespace, gives 0;
                ' a list with none gives 1. Without the list element the method falls through to
                ' the failure code 2.
                If xmlResponse.GetElementsByTagName("BusinessBranch", "http://fina.hr/eracun/b2b/sync/GetReceiverList/v0.1").Count <> 0 Then
                    Return 0
                End If
                Return 1
            End If

            ' AckStatusText, when present, replaces this fallback, and the result is still 2.
            _errorMessage = "GREŠKA: Server nije vratio listu primatelja!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return 2

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            ' Every failure branch returns 2, the same code used for parameter and certificate
            ' errors.
            Return 2

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return 2

        End Try

    End Function

    ''' <summary>
    ''' Asks for the FiskStatus of a received invoice by its InvoiceID, with the company as BuyerID.
    ''' True when the reply contains B2BIncomingInvoiceFiskStatus in its sync namespace; the status
    ''' details stay in ServiceResponseRaw.
    ''' </summary>
    Public Function GetB2BIncomingInvoiceFiskStatus(invoiceID As String) As Boolean

        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BIncomingInvoiceFiskStatus")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' An empty ID is refused before the certificate is loaded.
        If String.IsNullOrEmpty(invoiceID) Then
            _errorMessage = "GREŠKA: Neispravan InvoiceID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BIncomingInvoiceFiskStatus")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BIncomingInvoiceFiskStatus

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' BuyerID, since the invoice was received by the company.
        xmlRequest.GetElementsByTagName("v01:BuyerID").Item(0).InnerText = "9934:" & _companyId
        xmlRequest.GetElementsByTagName("v0:InvoiceID").Item(0).InnerText = invoiceID

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("B2BIncomingInvoiceFiskStatus", "http://fina.hr/eracun/b2b/sync/GetB2BIncomingInvoiceFiskStatus/v0.1").Count <> 0 Then
                ' Presence of the status element alone decides success.
                Return True
            End If

            ' AckStatusText, when the reply carries it, replaces this generic text.
            _errorMessage = "GREŠKA: Server nije vratio status za traženi invoiceID!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Asks for the FiskStatus of a sent invoice by InvoiceID, with the company ID as SupplierID.
    ''' Returns True when B2BOutgoingInvoiceFiskStatus is present.
    ''' </summary>
    Public Function GetB2BOutgoingInvoiceFiskStatus(invoiceID As String) As Boolean

        ' Uses the second service path, like the incoming FiskStatus query.
        Dim requestUrl = _serviceUrl & "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"

        ' Poruka u log
        _logger.AppendLogMessage("*** GetB2BOutgoingInvoiceFiskStatus")

        ' ---------------------------------------------------------------
        ' --- PRIPREMA REQUESTA ---
        ' ---------------------------------------------------------------

        ' Stanje u pocetno 
        CleanState()

        ' Provjera parametara
        If Not CheckMandatoryParams() Then Return False

        ' An empty ID stops the call before any certificate or network work.
        If String.IsNullOrEmpty(invoiceID) Then
            _errorMessage = "GREŠKA: Neispravan InvoiceID računa!"
            _logger.AppendLogMessage(_errorMessage)
            Return False
        End If

        ' Ucitavanje certifikata
        Dim certificate As X509Certificate2
        Try
            certificate = New X509Certificate2(_certificateFilePath, _certificatePassword)
        Catch ex As Exception
            ' Neuspjesno ucitavanje certifikata
            _errorMessage = "GREŠKA: Certifikat nije moguće učitati!"
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False
        End Try

        ' Korjenski HTTP Request
        Dim httpRequest As HttpWebRequest
        httpRequest = WebRequest.Create(requestUrl)

        ' HTTP Headers
        httpRequest.ContentType = "text/xml; charset=utf-8;"
        httpRequest.Method = "POST"
        httpRequest.Timeout = _requestTimeout
        httpRequest.Headers.Add("SOAPAction", "http://fina.hr/eracun/b2b/GetB2BOutgoingInvoiceFiskStatus")

        ' Certificate
        httpRequest.ClientCertificates.Add(certificate)

        ' Payload
        ' read the SOAP message template 
        Dim soapMessage As String = My.Resources.FINA_GetB2BOutgoingInvoiceFiskStatus

        ' convert to an XmlDocument 
        Dim xmlRequest As New XmlDocument()
        xmlRequest.PreserveWhitespace = True
        xmlRequest.LoadXml(soapMessage)

        ' Postavljanje security timestampa
        Dim tmpTime As DateTime = DateTime.UtcNow
        xmlRequest.GetElementsByTagName("wsu:Created").Item(0).InnerText = tmpTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Dim tmpTime2 As DateTime = tmpTime.AddMinutes(5)
        xmlRequest.GetElementsByTagName("wsu:Expires").Item(0).InnerText = tmpTime2.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

        ' Postavljanje BinarySecurityToken-a
        Dim bst As String = Convert.ToBase64String(certificate.Export(X509ContentType.Cert))
        xmlRequest.GetElementsByTagName("wsse:BinarySecurityToken").Item(0).InnerText = bst

        ' Popunjavanje tijela requesta
        xmlRequest.GetElementsByTagName("v01:MessageID").Item(0).InnerText = Guid.NewGuid().ToString
        ' SupplierID, where the incoming FiskStatus query sends BuyerID; the rest of the body
        ' matches that query.
        xmlRequest.GetElementsByTagName("v01:SupplierID").Item(0).InnerText = "9934:" & _companyId
        xmlRequest.GetElementsByTagName("v0:InvoiceID").Item(0).InnerText = invoiceID

        ' ---------------------------------------------------------------
        ' --- SLANJE POZIVA ---
        ' ---------------------------------------------------------------

        Try

            ' Potpisivanje poruke
            xmlRequest = FinaMsgSignature.CreateRequestSignature(xmlRequest, certificate)

            ' Pretvaranje xmlRequesta u HTTP Request Stream
            Dim soapMsg As String
            Dim st As New MemoryStream()
            xmlRequest.Save(st)
            Dim requestData As Byte() = st.ToArray()
            soapMsg = Encoding.UTF8.GetString(requestData)

            ' Poruka u log
            Dim sEndPointUrl As String = httpRequest.RequestUri.ToString & " (" & httpRequest.Headers.Get("SOAPAction") & ")"
            _logger.LogRequestMessage(sEndPointUrl, soapMsg)

            ' Slanje poziva
            Using requestStream As Stream = httpRequest.GetRequestStream()
                requestStream.Write(requestData, 0, requestData.Length)
            End Using

            ' Dohvacanje response-a
            Using response As WebResponse = httpRequest.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    _serviceResponseRaw = reader.ReadToEnd()
                End Using
            End Using

            ' Poruka u log
            _logger.LogResponseMessage(sEndPointUrl, _serviceResponseRaw)

            ' Ucitavanje stringa u XmlDocument
            Dim xmlResponse As New XmlDocument()
            xmlResponse.LoadXml(_serviceResponseRaw)

            ' Obrada rezultata
            If xmlResponse.GetElementsByTagName("B2BOutgoingInvoiceFiskStatus", "http://fina.hr/eracun/b2b/sync/GetB2BOutgoingInvoiceFiskStatus/v0.1").Count <> 0 Then
                ' The status element in the GetB2BOutgoingInvoiceFiskStatus sync namespace is
                ' enough; its content is left to the caller.
                Return True
            End If

            ' Same fallback and AckStatusText override as the incoming FiskStatus query.
            _errorMessage = "GREŠKA: Server nije vratio status za traženi invoiceID!"
            If xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Count <> 0 Then
                _errorMessage = "GREŠKA: " & xmlResponse.GetElementsByTagName("AckStatusText", "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1").Item(0).InnerText
            End If
            _logger.AppendLogMessage(_errorMessage)
            Return False

        Catch ex As WebException

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"

            ' Obrada response-a ako ga ima
            If ex.Response IsNot Nothing Then
                ' A fault body from an error status is kept in ServiceResponseRaw, as in every
                ' other operation.
                Using SOAPResponse As WebResponse = ex.Response
                    Using reader As New System.IO.StreamReader(SOAPResponse.GetResponseStream())
                        _serviceResponseRaw = reader.ReadToEnd()
                    End Using
                End Using

                ' Poruka u log
                _logger.LogResponseMessage(requestUrl, _serviceResponseRaw)
            End If

            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        Catch ex As Exception

            ' Slanje requesta nije uspjelo
            _errorMessage = "GREŠKA: Došlo je do greške u komunikaciji!"
            ' Any other exception inside the Try, including a reply that can't be parsed, ends
            ' here with the communication message.
            _logger.AppendLogMessage(_errorMessage)
            _logger.AppendLogMessage("EXCEPTION: " & ex.Message)
            Return False

        End Try

    End Function

End Class
