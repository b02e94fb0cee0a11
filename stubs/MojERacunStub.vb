' Stand-in for the moj-eRačun e-invoice exchange (apis/v2, api/fiscalization, api/mps), served
' under /mojeracun/. It keeps the exchanged documents, their process statuses and the
' fiscalization events (payments, rejections, e-reports) in memory and computes every reply
' from that state. Credentials (Username as a JSON number, Password, CompanyId, SoftwareId;
' eReporting: the same names in lower case) must match a company of participants.json.
' Errors: under apis/v2/ HTTP 200 with {"Messages":["text"]}; under api/fiscalization/ and
' api/mps/ a 4xx with {"message":"text"}, which is where the client reads them.
Imports System.Globalization
Imports System.Text
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

Public Class MojERacunStub

    Private Const Sent As Integer = 30, Delivered As Integer = 40

    ''' <summary>A document exchanged through the service (apis/v2/send).</summary>
    Private Class Doc
        Public Id As Integer
        Public Ubl As UblDocument
        Public SentAt As DateTime
        Public StatusId As Integer = Sent
        Public DeliveredAt As DateTime?
        Public ImportedAt As DateTime?
        Public ProcessStatus As Integer?
        Public RejectReason As String
        Public ProcessUpdatedAt As DateTime?
    End Class

    ''' <summary>A fiscalization event: payment, rejection or e-report.</summary>
    Private Class FiscalEvent
        Public ElectronicId As Integer
        Public MessageType As String
        Public SellerOib As String
        Public BuyerOib As String
        Public [Date] As DateTime        ' the business date (payment, rejection, issue date)
        Public Reference As String       ' document number or internal mark
        Public RecordedAt As DateTime
    End Class

    ''' <summary>A refused request; Handle answers it in the shape of the API it came to.</summary>
    Private Class Refusal
        Inherits Exception
        Public ReadOnly Status As Integer
        Public Sub New(status As Integer, text As String)
            MyBase.New(text)
            Me.Status = status
        End Sub
    End Class

    Private ReadOnly _docs As New List(Of Doc)
    Private ReadOnly _events As New List(Of FiscalEvent)
    Private _nextId As Integer = 100001

    Private Shared ReadOnly ProcessStatusNames As New Dictionary(Of Integer, String) From {
        {0, "Prihvaćeno"}, {1, "Odbijeno"}, {2, "Plaćeno u potpunosti"}, {3, "Djelomično plaćeno"}, {99, "Zaprimljeno"}}

    Public Function Handle(request As StubRequest) As StubResponse
        Dim path = request.Path.Trim("/"c)
        Dim lower = path.ToLowerInvariant()
        Try
            If lower = "apis/v2/ping" Then
                If request.Method <> "GET" Then Fail(405, "Ping se poziva metodom GET.")
                Return StubResponse.Json(200, New JObject From {{"Status", "ok"}})
            End If
            If request.Method <> "POST" Then Fail(405, "Očekuje se metoda POST.")
            Dim body = request.JsonBody()
            If lower.StartsWith("apis/v2/notifyimport/") Then Return NotifyImport(body, path.Substring("apis/v2/notifyimport/".Length))
            Select Case lower
                Case "apis/v2/send" : Return Send(body)
                Case "apis/v2/queryinbox" : Return QueryBox(body, inbox:=True)
                Case "apis/v2/queryoutbox" : Return QueryBox(body, inbox:=False)
                Case "apis/v2/receive" : Return Receive(body)
                Case "apis/v2/updatedokumentprocessstatus" : Return UpdateProcessStatus(body)
                Case "apis/v2/querydocumentprocessstatusinbox" : Return QueryProcessStatus(body, inbox:=True)
                Case "apis/v2/querydocumentprocessstatusoutbox" : Return QueryProcessStatus(body, inbox:=False)
                Case "api/fiscalization/markpaid" : Return MarkPaid(body)
                Case "api/fiscalization/reject" : Return Reject(body)
                Case "api/fiscalization/markpaidwithoutelectronicid" : Return WithoutElectronicId(body, "PAYMENT")
                Case "api/fiscalization/rejectwithoutelectronicid" : Return WithoutElectronicId(body, "REJECTION")
                Case "api/fiscalization/ereporting" : Return EReporting(body)
                Case "api/fiscalization/statusinbox" : Return StatusBox(body, inbox:=True)
                Case "api/fiscalization/statusoutbox" : Return StatusBox(body, inbox:=False)
                Case "api/mps/check" : Return Check(body)
            End Select
            Return StubResponse.Text(404, "unknown call " & path)
        Catch refused As Refusal
            If lower.StartsWith("apis/v2/") Then
                Return StubResponse.Json(200, New JObject From {{"Messages", New JArray(refused.Message)}})
            End If
            Return StubResponse.Json(refused.Status, New JObject From {{"message", refused.Message}})
        End Try
    End Function

    '--- apis/v2 ------------------------------------------------------------------------------

    Private Function Send(body As JObject) As StubResponse
        Dim oib = Authenticate(body)
        Dim ubl = ParseUbl(Required(body, "File"))
        If ubl.SupplierOib <> oib Then Fail(400, "Dobavljač u dokumentu (" & ubl.SupplierOib & ") nije tvrtka pošiljatelj (" & oib & ").")
        If String.IsNullOrEmpty(ubl.BuyerOib) OrElse Not Participants.IsRegistered(ubl.BuyerOib) Then
            Fail(400, "Primatelj " & ubl.BuyerOib & " nije registriran za primanje e-računa.")
        End If
        If _docs.Any(Function(d) d.Ubl.SupplierOib = oib AndAlso d.Ubl.Number = ubl.Number AndAlso d.Ubl.Year = ubl.Year) Then
            Fail(400, "Dokument broj " & ubl.Number & " već je poslan.")
        End If
        Dim doc As New Doc With {.Id = NewId(), .Ubl = ubl, .SentAt = DateTime.Now}
        _docs.Add(doc)
        Return StubResponse.Json(200, New JObject From {{"ElectronicId", doc.Id}, {"DocumentNr", ubl.Number},
            {"DocumentTypeId", DocumentTypeId(ubl)}, {"StatusId", doc.StatusId}, {"Sent", Stamp(doc.SentAt)}})
    End Function

    Private Function QueryBox(body As JObject, inbox As Boolean) As StubResponse
        Dim found = Filter(body, Box(Authenticate(body), inbox), Function(d) d.StatusId, Function(d) d.SentAt)
        Dim filterText = Given(body, "Filter")
        If filterText IsNot Nothing Then
            If Not filterText.Equals("Undelivered", StringComparison.OrdinalIgnoreCase) Then Fail(400, "Nepoznat filter: " & filterText)
            found = found.Where(Function(d) Not d.DeliveredAt.HasValue)
        End If
        Return StubResponse.Json(200, New JArray(found.Select(AddressOf DocJson)))
    End Function

    Private Function Receive(body As JObject) As StubResponse
        Dim oib = Authenticate(body)
        Dim doc = FindDoc(Required(body, "ElectronicId"), oib, buyerOnly:=False)
        If doc.Ubl.BuyerOib = oib AndAlso Not doc.DeliveredAt.HasValue Then
            doc.DeliveredAt = DateTime.Now
            doc.StatusId = Delivered
        End If
        Return StubResponse.Text(200, doc.Ubl.Xml, "application/xml; charset=utf-8")
    End Function

    Private Function UpdateProcessStatus(body As JObject) As StubResponse
        Dim oib = Authenticate(body)
        Dim doc = FindDoc(Required(body, "ElectronicId"), oib, buyerOnly:=True)
        Dim status As Integer
        If Not Integer.TryParse(Required(body, "StatusId"), status) OrElse Not ProcessStatusNames.ContainsKey(status) Then
            Fail(400, "Nepoznat status obrade: " & CStr(body("StatusId")))
        End If
        Dim reason = Given(body, "RejectReason")
        If status = 1 AndAlso reason Is Nothing Then Fail(400, "Za odbijanje je obavezan RejectReason.")
        doc.ProcessStatus = status
        doc.RejectReason = reason
        doc.ProcessUpdatedAt = DateTime.Now
        Return StubResponse.Json(200, New JObject From {{"electronicId", doc.Id}, {"dokumentProcessStatus", status},
            {"dokumentProcessStatusName", ProcessStatusNames(status)}, {"rejectReason", reason}})
    End Function

    Private Function QueryProcessStatus(body As JObject, inbox As Boolean) As StubResponse
        Dim byUpdate = body("ByUpdateDate") IsNot Nothing AndAlso body("ByUpdateDate").Type = JTokenType.Boolean AndAlso CBool(body("ByUpdateDate"))
        Dim found = Filter(body, Box(Authenticate(body), inbox), Function(d) d.ProcessStatus,
                           Function(d) If(byUpdate, d.ProcessUpdatedAt, d.SentAt))
        Return StubResponse.Json(200, New JArray(found.Select(Function(d) New JObject From {
            {"ElectronicId", d.Id}, {"DocumentNr", d.Ubl.Number}, {"StatusId", d.StatusId},
            {"DokumentProcessStatus", If(d.ProcessStatus.HasValue, New JValue(d.ProcessStatus.Value), JValue.CreateNull())},
            {"DokumentProcessStatusName", If(d.ProcessStatus.HasValue, ProcessStatusNames(d.ProcessStatus.Value), Nothing)},
            {"RejectReason", d.RejectReason}, {"Sent", Stamp(d.SentAt)}, {"ProcessStatusUpdated", Stamp(d.ProcessUpdatedAt)}})))
    End Function

    Private Function NotifyImport(body As JObject, id As String) As StubResponse
        Dim doc = FindDoc(id, Authenticate(body), buyerOnly:=True)
        doc.ImportedAt = DateTime.Now
        Return StubResponse.Json(200, New JObject From {{"Status", "ok"}, {"ElectronicId", doc.Id}, {"Imported", Stamp(doc.ImportedAt)}})
    End Function

    '--- api/fiscalization, api/mps -------------------------------------------------------------

    Private Function MarkPaid(body As JObject) As StubResponse
        Dim oib = Authenticate(body)
        Dim doc = FindDoc(Required(body, "ElectronicId"), oib, buyerOnly:=False)
        If doc.Ubl.SupplierOib <> oib Then Fail(403, "Plaćanje evidentira izdavatelj dokumenta " & doc.Id & ".")
        Dim paid = ParseDate(Required(body, "PaymentDate"), "PaymentDate")
        Dim amountToken = body("PaymentAmount")
        If amountToken Is Nothing OrElse Not {JTokenType.Integer, JTokenType.Float}.Contains(amountToken.Type) OrElse CDec(amountToken) <= 0 Then
            Fail(400, "PaymentAmount mora biti pozitivan broj.")
        End If
        Required(body, "PaymentMethod")
        Dim ev = Record(doc.Id, "PAYMENT", doc.Ubl.SupplierOib, doc.Ubl.BuyerOib, paid, doc.Ubl.Number)
        Return StubResponse.Json(200, EventJson(ev))
    End Function

    Private Function Reject(body As JObject) As StubResponse
        Dim oib = Authenticate(body)
        Dim doc = FindDoc(Required(body, "ElectronicId"), oib, buyerOnly:=True)
        Dim rejected = ParseDate(Required(body, "RejectionDate"), "RejectionDate")
        Required(body, "RejectionReasonType")
        Required(body, "RejectionDescription")
        Dim ev = Record(doc.Id, "REJECTION", doc.Ubl.SupplierOib, doc.Ubl.BuyerOib, rejected, doc.Ubl.Number)
        Return StubResponse.Json(200, EventJson(ev))
    End Function

    ''' <summary>markPaidWithoutElectronicID / rejectWithoutElectronicId: a document not exchanged here.</summary>
    Private Function WithoutElectronicId(body As JObject, messageType As String) As StubResponse
        Dim oib = Authenticate(body)
        Dim fields = If(messageType = "PAYMENT",
            {"dateOfFiscalization", "InternalMark", "IssueDate", "SenderIdentifierValue", "RecipientIdentifierValue", "PaymentDate", "PaymentAmount", "PaymentMethod"},
            {"dateOfFiscalization", "InternalMark", "IssueDate", "SenderIdentifierValue", "RecipientIdentifierValue", "RejectionDate", "RejectionReasonType", "RejectionReasonDescription"})
        Dim values = fields.ToDictionary(Function(f) f, Function(f) Required(body, f))
        For Each f In fields.Where(Function(name) name.EndsWith("Date") OrElse name = "dateOfFiscalization")
            ParseDate(values(f), f)
        Next
        Dim seller = values("SenderIdentifierValue"), buyer = values("RecipientIdentifierValue")
        If Not {seller, buyer}.All(Function(v) v.Length = 11 AndAlso v.All(AddressOf Char.IsDigit)) Then Fail(400, "OIB mora imati 11 znamenki.")
        If oib <> seller AndAlso oib <> buyer Then Fail(403, "Tvrtka " & oib & " nije strana dokumenta " & values("InternalMark") & ".")
        If messageType = "PAYMENT" Then
            Dim amount As Decimal
            If Not Decimal.TryParse(values("PaymentAmount"), NumberStyles.Number, CultureInfo.InvariantCulture, amount) Then Fail(400, "Neispravan PaymentAmount: " & values("PaymentAmount"))
        End If
        Dim ev = Record(NewId(), messageType, seller, buyer, ParseDate(values(fields(5)), fields(5)), values("InternalMark"))
        Dim recordXml As New XElement(If(messageType = "PAYMENT", "PaymentWithoutElectronicId", "RejectionWithoutElectronicId"),
            New XElement("ElectronicId", ev.ElectronicId), New XElement("Recorded", Stamp(ev.RecordedAt)),
            fields.Select(Function(f) New XElement(Char.ToUpperInvariant(f(0)) & f.Substring(1), values(f))))
        Dim xml = Encoding.UTF8.GetBytes(recordXml.ToString(SaveOptions.DisableFormatting))
        Return StubResponse.Json(200, New JObject From {{"encodedXml", Convert.ToBase64String(xml)}})
    End Function

    Private Function EReporting(body As JObject) As StubResponse
        Dim oib = Authenticate(body, lowerCase:=True)
        Dim ubl = ParseUbl(Required(body, "file"))
        If oib <> ubl.SupplierOib AndAlso oib <> ubl.BuyerOib Then Fail(403, "Tvrtka " & oib & " nije strana računa " & ubl.Number & ".")
        If _events.Any(Function(e) e.MessageType = "EREPORTING" AndAlso e.SellerOib = ubl.SupplierOib AndAlso e.Reference = ubl.Number) Then
            Fail(409, "Račun " & ubl.Number & " već je prijavljen.")
        End If
        Dim ev = Record(NewId(), "EREPORTING", ubl.SupplierOib, ubl.BuyerOib, ParseDate(ubl.IssueDate, "IssueDate"), ubl.Number)
        Return StubResponse.Json(200, New JObject From {{"ElectronicId", ev.ElectronicId}, {"DocumentNr", ubl.Number}, {"Status", "ACCEPTED"}})
    End Function

    Private Function StatusBox(body As JObject, inbox As Boolean) As StubResponse
        Dim oib = Authenticate(body)
        Dim found = _events.Where(Function(e) If(inbox, e.BuyerOib, e.SellerOib) = oib)
        Dim messageType = Given(body, "messageType")
        If messageType IsNot Nothing Then found = found.Where(Function(e) e.MessageType.Equals(messageType, StringComparison.OrdinalIgnoreCase))
        Dim id = Given(body, "electronicId")
        If id IsNot Nothing Then found = found.Where(Function(e) CStr(e.ElectronicId) = id)
        Dim status = Given(body, "status")
        If status IsNot Nothing Then found = found.Where(Function(e) "ACCEPTED".Equals(status, StringComparison.OrdinalIgnoreCase))
        Dim dateFrom = Given(body, "dateFrom"), dateTo = Given(body, "dateTo")
        If dateFrom IsNot Nothing Then
            Dim limit = ParseDate(dateFrom, "dateFrom")
            found = found.Where(Function(e) e.Date >= limit)
        End If
        If dateTo IsNot Nothing Then
            Dim limit = ParseDate(dateTo, "dateTo")
            found = found.Where(Function(e) e.Date <= limit)
        End If
        Return StubResponse.Json(200, New JArray(found.Select(AddressOf EventJson)))
    End Function

    Private Function Check(body As JObject) As StubResponse
        Authenticate(body)
        Dim idType = Required(body, "IdentifierType"), value = Required(body, "IdentifierValue")
        If idType <> "9934" Then Fail(400, "Nepoznat tip identifikatora: " & idType & " (očekuje se 9934, OIB).")
        Dim company = Participants.Companies.FirstOrDefault(Function(c) CStr(c("oib")) = value)
        If company Is Nothing Then Fail(404, "Subjekt " & idType & ":" & value & " nije registriran u sustavu.")
        Return StubResponse.Json(200, New JObject From {{"identifierType", idType}, {"identifierValue", value},
            {"name", CStr(company("name"))}, {"registered", True}})
    End Function

    '--- helpers --------------------------------------------------------------------------------

    Private Shared Sub Fail(status As Integer, text As String)
        Throw New Refusal(status, text)
    End Sub

    ''' <summary>The OIB of the company whose credentials the body carries.</summary>
    Private Function Authenticate(body As JObject, Optional lowerCase As Boolean = False) As String
        Dim name = Function(n As String) If(lowerCase, Char.ToLowerInvariant(n(0)) & n.Substring(1), n)
        Dim user = body(name("Username"))
        If user Is Nothing OrElse user.Type <> JTokenType.Integer Then Fail(401, name("Username") & " mora biti broj.")
        Dim company = Participants.FindBy("mojERacun", "userName", CStr(user))
        Dim account = company?("mojERacun")
        If account Is Nothing OrElse CStr(account("password")) <> CStr(body(name("Password"))) Then
            Fail(401, "Neispravno korisničko ime ili lozinka.")
        End If
        If CStr(account("companyId")) <> CStr(body(name("CompanyId"))) Then Fail(401, "Korisnik nema pristup tvrtki " & CStr(body(name("CompanyId"))) & ".")
        If CStr(account("softwareId")) <> CStr(body(name("SoftwareId"))) Then Fail(401, "Neispravna oznaka softvera: " & CStr(body(name("SoftwareId"))) & ".")
        Return CStr(company("oib"))
    End Function

    Private Shared Function Given(body As JObject, name As String) As String
        Dim token = body(name)
        If token Is Nothing OrElse token.Type = JTokenType.Null OrElse CStr(token) = "" Then Return Nothing
        Return CStr(token)
    End Function

    Private Shared Function Required(body As JObject, name As String) As String
        Dim value = Given(body, name)
        If value Is Nothing Then Fail(400, "Nedostaje polje " & name & ".")
        Return value
    End Function

    Private Shared Function ParseDate(text As String, field As String) As DateTime
        Dim value As DateTime
        If Not DateTime.TryParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
            Fail(400, "Neispravan datum " & field & ": '" & text & "' (očekuje se yyyy-MM-dd).")
        End If
        Return value
    End Function

    Private Shared Function ParseUbl(xml As String) As UblDocument
        Try
            Dim ubl = UblDocument.Parse(xml)
            If String.IsNullOrEmpty(ubl.Number) OrElse String.IsNullOrEmpty(ubl.SupplierOib) Then Fail(400, "Dokument nema broj ili dobavljača.")
            Return ubl
        Catch ex As Xml.XmlException
            Fail(400, "Dokument nije ispravan XML: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function NewId() As Integer
        _nextId += 1
        Return _nextId - 1
    End Function

    Private Function Box(oib As String, inbox As Boolean) As IEnumerable(Of Doc)
        Return _docs.Where(Function(d) If(inbox, d.Ubl.BuyerOib, d.Ubl.SupplierOib) = oib)
    End Function

    ''' <summary>A stored document the company is a party of (or the buyer of, if buyerOnly).</summary>
    Private Function FindDoc(idText As String, oib As String, buyerOnly As Boolean) As Doc
        Dim doc = _docs.FirstOrDefault(Function(d) CStr(d.Id) = idText)
        If doc Is Nothing Then Fail(404, "Dokument " & idText & " ne postoji.")
        If doc.Ubl.BuyerOib <> oib AndAlso (buyerOnly OrElse doc.Ubl.SupplierOib <> oib) Then
            Fail(403, "Tvrtka " & oib & If(buyerOnly, " nije primatelj", " nije strana") & " dokumenta " & idText & ".")
        End If
        Return doc
    End Function

    ''' <summary>The filters the apis/v2 queries share; the status and the date are the call's own.</summary>
    Private Shared Function Filter(body As JObject, docs As IEnumerable(Of Doc), statusOf As Func(Of Doc, Integer?),
                                   dateOf As Func(Of Doc, DateTime?)) As IEnumerable(Of Doc)
        Dim id = Given(body, "ElectronicId"), status = Given(body, "StatusId")
        Dim invoiceYear = Given(body, "InvoiceYear"), number = Given(body, "InvoiceNumber")
        If id IsNot Nothing Then docs = docs.Where(Function(d) CStr(d.Id) = id)
        If status IsNot Nothing Then docs = docs.Where(Function(d) statusOf(d).HasValue AndAlso CStr(statusOf(d).Value) = status)
        If invoiceYear IsNot Nothing Then docs = docs.Where(Function(d) d.Ubl.Year = invoiceYear)
        If number IsNot Nothing Then docs = docs.Where(Function(d) d.Ubl.Number = number)
        If Given(body, "From") IsNot Nothing Then
            Dim limit = ParseDate(Given(body, "From"), "From")
            docs = docs.Where(Function(d) dateOf(d).HasValue AndAlso dateOf(d).Value.Date >= limit)
        End If
        If Given(body, "To") IsNot Nothing Then
            Dim limit = ParseDate(Given(body, "To"), "To")
            docs = docs.Where(Function(d) dateOf(d).HasValue AndAlso dateOf(d).Value.Date <= limit)
        End If
        Return docs.ToList()
    End Function

    Private Function Record(id As Integer, messageType As String, seller As String, buyer As String, day As DateTime, reference As String) As FiscalEvent
        Dim ev As New FiscalEvent With {.ElectronicId = id, .MessageType = messageType, .SellerOib = seller, .BuyerOib = buyer,
                                        .Date = day, .Reference = reference, .RecordedAt = DateTime.Now}
        _events.Add(ev)
        Return ev
    End Function

    Private Shared Function EventJson(ev As FiscalEvent) As JObject
        Return New JObject From {{"electronicId", ev.ElectronicId}, {"messageType", ev.MessageType}, {"status", "ACCEPTED"},
            {"date", ev.Date.ToString("yyyy-MM-dd")}, {"documentNr", ev.Reference},
            {"senderIdentifierValue", ev.SellerOib}, {"recipientIdentifierValue", ev.BuyerOib}, {"recorded", Stamp(ev.RecordedAt)}}
    End Function

    Private Shared Function DocJson(d As Doc) As JObject
        Return New JObject From {
            {"ElectronicId", d.Id}, {"DocumentNr", d.Ubl.Number}, {"DocumentTypeId", DocumentTypeId(d.Ubl)},
            {"StatusId", d.StatusId}, {"StatusName", If(d.StatusId = Delivered, "Dostavljeno", "Poslano")},
            {"SenderBusinessNumber", d.Ubl.SupplierOib}, {"SenderBusinessName", CompanyName(d.Ubl.SupplierOib)},
            {"RecipientBusinessNumber", d.Ubl.BuyerOib}, {"RecipientBusinessName", CompanyName(d.Ubl.BuyerOib)},
            {"IssueDate", d.Ubl.IssueDate}, {"Amount", d.Ubl.Amount},
            {"Sent", Stamp(d.SentAt)}, {"Delivered", Stamp(d.DeliveredAt)}, {"Imported", Stamp(d.ImportedAt)}}
    End Function

    Private Shared Function CompanyName(oib As String) As String
        Return CStr(Participants.Companies.FirstOrDefault(Function(c) CStr(c("oib")) = oib)?("name"))
    End Function

    Private Shared Function DocumentTypeId(ubl As UblDocument) As Integer
        Return If(ubl.RootName = "CreditNote", 2, 1)
    End Function

    Private Shared Function Stamp(moment As DateTime?) As String
        Return If(moment.HasValue, moment.Value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture), Nothing)
    End Function
End Class
