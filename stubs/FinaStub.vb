' Stand-in for Fina's B2B e-invoice web services (two SOAP 1.1 endpoints whose requests are signed
' with WS-Security by the caller's certificate). It verifies every request's signature and
' timestamp, keeps the sent invoices in memory and answers each operation from that state.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.Linq

Public Class FinaStub
    Private Const SendEndpoint = "SendB2BOutgoingInvoicePKIWebService/services/SendB2BOutgoingInvoicePKIWebService"
    Private Const BuyerEndpoint = "B2BFinaInvoiceWebService/services/B2BFinaInvoiceWebService"
    Private Const Components = "http://fina.hr/eracun/b2b/invoicewebservicecomponents/v0.1"
    Private Const SoapNs = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const WsseNs = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Private Const WsuNs = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
    Private Const XPathTransform = "http://www.w3.org/TR/1999/REC-xpath-19991116"
    Private Shared ReadOnly C As XNamespace = Components

    ''' <summary>Operation (last segment of the SOAPAction) -> endpoint, namespace, party element.</summary>
    Private Shared ReadOnly Operations As New Dictionary(Of String, (Endpoint As String, Ns As String, Party As String)) From {
        {"Echo", (SendEndpoint, "http://fina.hr/eracun/b2b/pki/Echo/v0.1", "SupplierID")},
        {"SendB2BOutgoingInvoice", (SendEndpoint, "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoice/v0.1", "SupplierID")},
        {"SendB2BOutgoingInvoiceReporting", (SendEndpoint, "http://fina.hr/eracun/b2b/pki/SendB2BOutgoingInvoiceReporting/v0.1", "SupplierID")},
        {"GetB2BOutgoingInvoiceStatus", (SendEndpoint, "http://fina.hr/eracun/b2b/pki/GetB2BOutgoingInvoiceStatus/v0.1", "SupplierID")},
        {"EchoBuyer", (BuyerEndpoint, "http://fina.hr/eracun/b2b/EchoBuyer/v0.1", "BuyerID")},
        {"ChangeB2BIncomingInvoiceStatus", (BuyerEndpoint, "http://fina.hr/eracun/b2b/ChangeB2BIncomingInvoiceStatus/v0.1", "BuyerID")},
        {"ChangeB2BOutgoingInvoiceStatus", (BuyerEndpoint, "http://fina.hr/eracun/b2b/ChangeB2BOutgoingInvoiceStatus/v0.1", "SupplierID")},
        {"GetB2BIncomingInvoiceList", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetB2BIncomingInvoiceList/v0.1", "BuyerID")},
        {"GetB2BOutgoingInvoiceList", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetB2BOutgoingInvoiceList/v0.1", "SupplierID")},
        {"GetB2BIncomingInvoice", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetB2BIncomingInvoice/v0.1", "BuyerID")},
        {"GetB2BOutgoingInvoice", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetB2BOutgoingInvoice/v0.1", "SupplierID")},
        {"GetB2BIncomingInvoiceFiskStatus", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetB2BIncomingInvoiceFiskStatus/v0.1", "BuyerID")},
        {"GetB2BOutgoingInvoiceFiskStatus", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetB2BOutgoingInvoiceFiskStatus/v0.1", "SupplierID")},
        {"GetReceiverList", (BuyerEndpoint, "http://fina.hr/eracun/b2b/sync/GetReceiverList/v0.1", "SupplierID")}}

    ''' <summary>One invoice or credit note sent through the service, with what happened to it since.</summary>
    Private Class StoredInvoice
        Public InvoiceID As String, SupplierInvoiceID As String, Year As String
        Public SupplierOib As String, BuyerOib As String, AdditionalBuyerID As String
        Public Document As Byte(), Ubl As UblDocument, Reporting As Boolean, Received As Date
        Public StatusCode As String = "RECEIVED", CodeReason As String, Note As String
        Public PayedDate As String, PayedAmount As String, PaymentMeansCode As String
        Public ReadOnly Events As New List(Of XElement)
    End Class

    Private ReadOnly _invoices As New List(Of StoredInvoice)
    Private _nextId As Long = 100000

    ''' <summary>A signature or a message the service cannot take at all: SOAP Fault, HTTP 500.</summary>
    Private Class FaultException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A refused request of a known company: HTTP 200 with AckStatusText.</summary>
    Private Class BusinessException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Function Handle(request As StubRequest) As StubResponse
        Dim action = If(request.Headers("SOAPAction"), "").Trim(""""c)
        Dim op = action.Substring(action.LastIndexOf("/"c) + 1)
        If Not Operations.ContainsKey(op) OrElse Operations(op).Endpoint <> request.Path Then
            Return Fault("Nepoznata operacija '" & action & "' na adresi " & request.Path)
        End If
        Dim info = Operations(op)
        Dim ns As XNamespace = info.Ns
        Dim msg As XmlElement
        Dim caller As String
        Try
            Dim doc = VerifyMessage(request.Body)
            msg = TryCast(doc.GetElementsByTagName(op & "Msg", info.Ns).Item(0), XmlElement)
            If msg Is Nothing Then Throw New FaultException("Tijelo poruke nema element " & op & "Msg.")
        Catch ex As Exception When TypeOf ex Is FaultException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is Security.Cryptography.CryptographicException
            Return Fault(ex.Message)
        End Try

        Try
            Dim party = Text(msg, Components, info.Party)
            If Not party.StartsWith("9934:") OrElse Not Participants.IsRegistered(party.Substring(5)) Then
                Throw New BusinessException(info.Party & " '" & party & "' nije registrirani sudionik.")
            End If
            caller = party.Substring(5)
            Select Case op
                Case "Echo", "EchoBuyer"
                    Return Reply(op, ns, New XElement(ns + "Echo", msg.GetElementsByTagName("Echo", info.Ns).Item(0)?.InnerText))
                Case "SendB2BOutgoingInvoice", "SendB2BOutgoingInvoiceReporting"
                    Dim stored = Send(msg, info.Ns, caller, op.EndsWith("Reporting"))
                    Return Reply(op, ns, New XElement(ns + "InvoiceID", stored.InvoiceID),
                                 New XElement(ns + "SupplierInvoiceID", stored.SupplierInvoiceID))
                Case "GetB2BOutgoingInvoiceStatus"
                    Dim inv = FindBySupplierNumber(caller, Text(msg, info.Ns, "SupplierInvoiceID"), Text(msg, info.Ns, "InvoiceYear"))
                    Return Reply(op, ns, New XElement(ns + "B2BOutgoingInvoiceStatus", Summary(inv)))
                Case "GetB2BIncomingInvoiceList", "GetB2BOutgoingInvoiceList"
                    Dim incoming = op.Contains("Incoming")
                    Dim name = If(incoming, "B2BIncomingInvoice", "B2BOutgoingInvoice")
                    Return Reply(op, ns, New XElement(ns + (name & "List"),
                        From inv In Filtered(msg, caller, incoming) Select New XElement(ns + name, Summary(inv))))
                Case "GetB2BIncomingInvoice", "GetB2BOutgoingInvoice"
                    Dim inv = FindForParty(Text(msg, info.Ns, "InvoiceID"), caller, op.Contains("Incoming"))
                    Dim envelope = If(inv.Ubl.RootName = "CreditNote", "CreditNoteEnvelope", "InvoiceEnvelope")
                    Return Reply(op, ns, New XElement(ns + op.Substring(3), Summary(inv),
                        New XElement(ns + envelope, Convert.ToBase64String(inv.Document))))
                Case "GetB2BIncomingInvoiceFiskStatus", "GetB2BOutgoingInvoiceFiskStatus"
                    Dim inv = FindForParty(Text(msg, info.Ns, "InvoiceID"), caller, op.Contains("Incoming"))
                    Return Reply(op, ns, New XElement(ns + op.Substring(3), New XElement(C + "InvoiceID", inv.InvoiceID),
                        New XElement(C + "FiskStatusCode", If(inv.Reporting, "REPORTED", "FISCALIZED")), inv.Events))
                Case "ChangeB2BIncomingInvoiceStatus"
                    Dim inv = FindForParty(Text(msg, info.Ns, "InvoiceID"), caller, True)
                    inv.StatusCode = Required(msg, "StatusCode")
                    inv.CodeReason = Text(msg, Components, "CodeReason")
                    inv.Note = Text(msg, Components, "Note")
                    inv.Events.Add(FiskEvent("BUYER_STATUS", New XElement(C + "StatusCode", inv.StatusCode)))
                    Return Reply(op, ns, New XElement(ns + "InvoiceID", inv.InvoiceID))
                Case "ChangeB2BOutgoingInvoiceStatus"
                    Return ChangeOutgoing(op, ns, msg, info.Ns, caller)
                Case Else ' GetReceiverList
                    If Text(msg, Components, "SearchField") <> "OIB" Then Throw New BusinessException("Podržano je samo pretraživanje po OIB-u.")
                    Dim value = Text(msg, Components, "SearchValue")
                    If Not value.StartsWith("HR") Then Throw New BusinessException("SearchValue mora biti oblika HR<OIB>.")
                    Return Reply(op, ns, New XElement(ns + "BusinessBranchList",
                        From company In Participants.Companies Where CStr(company("oib")) = value.Substring(2)
                        Select New XElement(ns + "BusinessBranch", New XElement(C + "ParticipantID", "9934:" & CStr(company("oib"))),
                                            New XElement(C + "Name", CStr(company("name"))))))
            End Select
        Catch ex As BusinessException
            Dim isChange = op.StartsWith("Change")
            Return Reply(op, ns, New XElement(C + "MessageAck", New XElement(C + "AckStatus", "REJECTED"),
                                              New XElement(C + "AckStatusText", ex.Message)),
                         If(isChange, New XElement(C + "ErrorMessage", ex.Message), Nothing))
        End Try
    End Function

    ' ---------------------------------------------------------------- WS-Security

    ''' <summary>SignedXml that also finds elements by wsu:Id (exactly one element must carry it).</summary>
    Private Class WsuSignedXml
        Inherits SignedXml
        Public Sub New(doc As XmlDocument)
            MyBase.New(doc)
        End Sub
        Public Overrides Function GetIdElement(doc As XmlDocument, id As String) As XmlElement
            Dim found = MyBase.GetIdElement(doc, id)
            If found IsNot Nothing Then Return found
            Dim nsm As New XmlNamespaceManager(doc.NameTable)
            nsm.AddNamespace("wsu", WsuNs)
            Dim nodes = doc.SelectNodes("//*[@wsu:Id=""" & id.Replace("""", "") & """]", nsm)
            Return If(nodes.Count = 1, CType(nodes(0), XmlElement), Nothing)
        End Function
    End Class

    ''' <summary>Parses the request and checks its WS-Security header; any fault throws.</summary>
    Private Function VerifyMessage(body As Byte()) As XmlDocument
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        Using ms As New MemoryStream(body)
            doc.Load(ms) ' the reader skips a BOM
        End Using
        Dim nsm As New XmlNamespaceManager(doc.NameTable)
        nsm.AddNamespace("soapenv", SoapNs) : nsm.AddNamespace("wsse", WsseNs)
        nsm.AddNamespace("wsu", WsuNs) : nsm.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
        Dim security = doc.SelectSingleNode("/soapenv:Envelope/soapenv:Header/wsse:Security", nsm)
        Dim bodyEl = CType(doc.SelectSingleNode("/soapenv:Envelope/soapenv:Body", nsm), XmlElement)
        Dim signature = CType(security?.SelectSingleNode("ds:Signature", nsm), XmlElement)
        Dim timestamp = CType(security?.SelectSingleNode("wsu:Timestamp", nsm), XmlElement)
        If signature Is Nothing OrElse timestamp Is Nothing OrElse bodyEl Is Nothing Then
            Throw New FaultException("Poruka nema Body, wsse:Security, ds:Signature ili wsu:Timestamp.")
        End If

        Dim tokenUri = signature.SelectSingleNode("ds:KeyInfo/wsse:SecurityTokenReference/wsse:Reference/@URI", nsm)?.Value
        If tokenUri Is Nothing OrElse Not tokenUri.StartsWith("#") Then Throw New FaultException("KeyInfo ne upućuje na BinarySecurityToken.")
        Dim token = security.SelectSingleNode("wsse:BinarySecurityToken[@wsu:Id=""" & tokenUri.Substring(1).Replace("""", "") & """]", nsm)
        If token Is Nothing Then Throw New FaultException("BinarySecurityToken " & tokenUri & " nije pronađen.")
        Dim certificate = X509CertificateLoader.LoadCertificate(Convert.FromBase64String(token.InnerText.Trim()))

        Dim signed As New WsuSignedXml(doc)
        signed.LoadXml(signature)
        ' Passing True makes SignedXml check only the signature against the certificate the
        ' message carries; it does not check that certificate's chain, validity or issuer. Any
        ' self-made certificate therefore passes here, whereas Fina's service accepts only the
        ' application certificates issued through Fina.
        If Not signed.CheckSignature(certificate, True) Then Throw New FaultException("Potpis poruke nije ispravan.")
        Dim referenced = signed.SignedInfo.References.Cast(Of Reference)().Select(Function(r) r.Uri).ToList()
        For Each part In {bodyEl, timestamp}
            If Not referenced.Contains("#" & part.GetAttribute("Id", WsuNs)) Then
                Throw New FaultException("Potpis ne obuhvaća " & part.LocalName & ".")
            End If
        Next

        Dim created = XmlConvert.ToDateTime(timestamp.SelectSingleNode("wsu:Created", nsm).InnerText, XmlDateTimeSerializationMode.Utc)
        Dim expires = XmlConvert.ToDateTime(timestamp.SelectSingleNode("wsu:Expires", nsm).InnerText, XmlDateTimeSerializationMode.Utc)
        If DateTime.UtcNow < created OrElse DateTime.UtcNow > expires Then Throw New FaultException("Poruka je izvan vremena valjanosti (Timestamp).")
        Return doc
    End Function

    ' ---------------------------------------------------------------- operations

    Private Function Send(msg As XmlElement, opNs As String, supplierOib As String, reporting As Boolean) As StoredInvoice
        Dim envelope = msg.GetElementsByTagName("B2BOutgoingInvoiceEnvelope", opNs).Item(0)
        If envelope Is Nothing Then Throw New BusinessException("Nedostaje B2BOutgoingInvoiceEnvelope.")
        Dim invoiceNode = If(envelope("InvoiceEnvelope", opNs), envelope("CreditNoteEnvelope", opNs))
        If invoiceNode Is Nothing Then Throw New BusinessException("Nedostaje InvoiceEnvelope ili CreditNoteEnvelope.")
        If Text(msg, opNs, "SpecificationIdentifier") = "" Then Throw New BusinessException("Nedostaje SpecificationIdentifier.")
        Dim supplierInvoiceId = Text(msg, opNs, "SupplierInvoiceID")
        If supplierInvoiceId = "" Then Throw New BusinessException("Nedostaje SupplierInvoiceID.")
        Dim buyerId = Text(msg, opNs, "BuyerID")
        If Not buyerId.StartsWith("9934:") OrElse Not Participants.IsRegistered(buyerId.Substring(5)) Then
            Throw New BusinessException("Primatelj '" & buyerId & "' nije registriran u sustavu razmjene e-računa.")
        End If

        Dim document As Byte()
        Dim ubl As UblDocument
        Try
            document = Convert.FromBase64String(invoiceNode.InnerText.Trim())
            ubl = UblDocument.Parse(VerifyInvoiceSignature(document))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is Security.Cryptography.CryptographicException
            Throw New BusinessException("Dokument nije moguće pročitati: " & ex.Message)
        End Try
        If ubl.RootName & "Envelope" <> invoiceNode.LocalName Then Throw New BusinessException(invoiceNode.LocalName & " sadrži dokument " & ubl.RootName & ".")
        If ubl.SupplierOib <> supplierOib Then Throw New BusinessException("Dobavljač u dokumentu (" & ubl.SupplierOib & ") nije pošiljatelj " & supplierOib & ".")
        If "9934:" & ubl.BuyerOib <> buyerId Then Throw New BusinessException("Kupac u dokumentu (" & ubl.BuyerOib & ") nije BuyerID " & buyerId & ".")
        Dim year = ubl.Year
        If _invoices.Any(Function(i) i.SupplierOib = supplierOib AndAlso i.SupplierInvoiceID = supplierInvoiceId AndAlso i.Year = year) Then
            Throw New BusinessException("Račun " & supplierInvoiceId & "/" & year & " je već poslan.")
        End If

        _nextId += 1
        Dim stored As New StoredInvoice With {
            .InvoiceID = _nextId.ToString(), .SupplierInvoiceID = supplierInvoiceId, .Year = year,
            .SupplierOib = supplierOib, .BuyerOib = ubl.BuyerOib, .AdditionalBuyerID = Text(msg, opNs, "AdditionalBuyerID"),
            .Document = document, .Ubl = ubl, .Reporting = reporting, .Received = Date.Now}
        stored.Events.Add(FiskEvent(If(reporting, "REPORTING", "SENT")))
        _invoices.Add(stored)
        Return stored
    End Function

    ''' <summary>Checks the document's own enveloped signature (the UBL signer's XPath transform is allowed).</summary>
    Private Function VerifyInvoiceSignature(document As Byte()) As String
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        Using ms As New MemoryStream(document)
            doc.Load(ms)
        End Using
        Dim signatures = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        If signatures.Count <> 1 Then Throw New BusinessException("Dokument nije potpisan.")
        Dim certNode = CType(signatures(0), XmlElement).GetElementsByTagName("X509Certificate", SignedXml.XmlDsigNamespaceUrl).Item(0)
        If certNode Is Nothing Then Throw New BusinessException("Potpis dokumenta nema certifikat.")
        Dim signed As New SignedXml(doc)
        signed.SafeCanonicalizationMethods.Add(XPathTransform)
        signed.LoadXml(CType(signatures(0), XmlElement))
        If Not signed.CheckSignature(X509CertificateLoader.LoadCertificate(Convert.FromBase64String(certNode.InnerText.Trim())), True) Then
            Throw New BusinessException("Potpis dokumenta nije ispravan.")
        End If
        Return doc.OuterXml
    End Function

    Private Function ChangeOutgoing(op As String, ns As XNamespace, msg As XmlElement, opNs As String, caller As String) As StubResponse
        Dim invoiceId = Text(msg, opNs, "InvoiceID")
        Dim inv = If(invoiceId <> "", FindForParty(invoiceId, caller, False),
                     FindBySupplierNumber(caller, Text(msg, opNs, "SupplierInvoiceID"), Text(msg, opNs, "InvoiceYear")))
        Dim statusCode = Required(msg, "StatusCode")
        Dim payedDate As Date, payedAmount As Decimal
        If Not Date.TryParseExact(Required(msg, "PayedDate"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, payedDate) Then
            Throw New BusinessException("PayedDate mora biti oblika yyyy-MM-dd.")
        End If
        If Not Decimal.TryParse(Required(msg, "PayedAmount"), NumberStyles.Number, CultureInfo.InvariantCulture, payedAmount) Then
            Throw New BusinessException("PayedAmount nije broj.")
        End If
        inv.StatusCode = statusCode
        inv.PayedDate = payedDate.ToString("yyyy-MM-dd")
        inv.PayedAmount = payedAmount.ToString("0.00", CultureInfo.InvariantCulture)
        inv.PaymentMeansCode = Required(msg, "PaymentMeansCode")
        inv.Events.Add(FiskEvent("PAYMENT", New XElement(C + "StatusCode", statusCode), New XElement(C + "PayedDate", inv.PayedDate),
                                 New XElement(C + "PayedAmount", inv.PayedAmount)))
        Return Reply(op, ns, New XElement(ns + "InvoiceID", inv.InvoiceID))
    End Function

    Private Function Filtered(msg As XmlElement, caller As String, incoming As Boolean) As IEnumerable(Of StoredInvoice)
        Dim status = Text(msg, Components, "StatusCode")
        Dim from = Text(msg, Components, "From"), [to] = Text(msg, Components, "To")
        Return _invoices.Where(Function(i) If(incoming, i.BuyerOib, i.SupplierOib) = caller AndAlso
            (status = "" OrElse i.StatusCode = status) AndAlso
            (from = "" OrElse String.CompareOrdinal(i.Received.ToString("yyyy-MM-dd"), from) >= 0) AndAlso
            ([to] = "" OrElse String.CompareOrdinal(i.Received.ToString("yyyy-MM-dd"), [to]) <= 0)).ToList()
    End Function

    Private Function FindForParty(invoiceId As String, caller As String, asBuyer As Boolean) As StoredInvoice
        Dim inv = _invoices.FirstOrDefault(Function(i) i.InvoiceID = invoiceId AndAlso If(asBuyer, i.BuyerOib, i.SupplierOib) = caller)
        If inv Is Nothing Then Throw New BusinessException("Račun s InvoiceID " & invoiceId & " nije pronađen.")
        Return inv
    End Function

    Private Function FindBySupplierNumber(caller As String, supplierInvoiceId As String, year As String) As StoredInvoice
        Dim inv = _invoices.FirstOrDefault(Function(i) i.SupplierOib = caller AndAlso i.SupplierInvoiceID = supplierInvoiceId AndAlso i.Year = year)
        If inv Is Nothing Then Throw New BusinessException("Račun " & supplierInvoiceId & "/" & year & " nije pronađen.")
        Return inv
    End Function

    ' ---------------------------------------------------------------- replies

    ''' <summary>The fields a list entry, a status read and a Get carry (components namespace).</summary>
    Private Function Summary(inv As StoredInvoice) As IEnumerable(Of XElement)
        Dim opt = Function(name As String, value As String) If(String.IsNullOrEmpty(value), Nothing, New XElement(C + name, value))
        Return {New XElement(C + "InvoiceID", inv.InvoiceID), New XElement(C + "SupplierInvoiceID", inv.SupplierInvoiceID),
                New XElement(C + "InvoiceYear", inv.Year), New XElement(C + "SupplierID", "9934:" & inv.SupplierOib),
                New XElement(C + "BuyerID", "9934:" & inv.BuyerOib), opt("AdditionalBuyerID", inv.AdditionalBuyerID),
                New XElement(C + "DocumentType", inv.Ubl.RootName), New XElement(C + "IssueDate", inv.Ubl.IssueDate),
                New XElement(C + "Amount", inv.Ubl.Amount.ToString("0.00", CultureInfo.InvariantCulture)),
                New XElement(C + "ReceivedDate", inv.Received.ToString("yyyy-MM-dd")),
                New XElement(C + "InvoiceStatus", New XElement(C + "StatusCode", inv.StatusCode), opt("CodeReason", inv.CodeReason),
                             opt("Note", inv.Note), opt("PayedDate", inv.PayedDate), opt("PayedAmount", inv.PayedAmount),
                             opt("PaymentMeansCode", inv.PaymentMeansCode))}.Where(Function(e) e IsNot Nothing)
    End Function

    Private Function FiskEvent(kind As String, ParamArray details As Object()) As XElement
        Return New XElement(C + "FiskEvent", New XElement(C + "EventType", kind),
                            New XElement(C + "EventTime", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")), details)
    End Function

    Private Function Reply(op As String, ns As XNamespace, ParamArray content As Object()) As StubResponse
        Dim soap As XNamespace = SoapNs
        Dim envelope = New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soapenv", SoapNs),
            New XElement(soap + "Body", New XElement(ns + (op & "AckMsg"),
                New XAttribute(XNamespace.Xmlns + "v0", ns.NamespaceName), New XAttribute(XNamespace.Xmlns + "v01", Components),
                New XElement(C + "MessageID", Guid.NewGuid().ToString()), content)))
        Return StubResponse.Text(200, "<?xml version=""1.0"" encoding=""UTF-8""?>" & envelope.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8")
    End Function

    Private Function Fault(text As String) As StubResponse
        Dim soap As XNamespace = SoapNs
        Dim envelope = New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soapenv", SoapNs),
            New XElement(soap + "Body", New XElement(soap + "Fault", New XElement("faultcode", "soapenv:Client"), New XElement("faultstring", text))))
        Return StubResponse.Text(500, envelope.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8")
    End Function

    ' ---------------------------------------------------------------- request fields

    Private Shared Function Text(msg As XmlElement, ns As String, name As String) As String
        Dim node = msg.GetElementsByTagName(name, ns).Item(0)
        Return If(node Is Nothing, "", node.InnerText.Trim())
    End Function

    Private Shared Function Required(msg As XmlElement, name As String) As String
        Dim value = Text(msg, Components, name)
        If value = "" Then Throw New BusinessException("Nedostaje " & name & ".")
        Return value
    End Function
End Class
