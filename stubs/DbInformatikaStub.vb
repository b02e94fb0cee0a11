' Stand-in for the DbInformatika e-invoice exchange (Token, api/...). Not the real service: it
' knows the demo companies of participants.json, keeps sent documents in memory and answers
' each call from that state, in the shapes the DbInformatika client of eRacunV2 reads.
' Login: POST Token (form grant_type=password, username, password) -> access_token; every
' other call needs "Authorization: Bearer <a token issued here>". Every reply is a JSON object
' with "errorMessage": null, or a 4xx with {"errorMessage": "text"} (Token: {"error": "text"}).
Imports System.Globalization
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class DbInformatikaStub
    Private Const TokenLifetimeSeconds As Integer = 3600

    ' Status codes of a document, shared by its sender and its buyer.
    Private Shared ReadOnly StatusNames As New Dictionary(Of Integer, String) From {
        {1, "Poslan"}, {2, "Preuzet"}, {3, "Prihvaćen"}, {4, "Odbijen"}, {5, "Plaćen"}}
    Private Const StatusRejected As Integer = 4
    Private Const StatusPaid As Integer = 5

    Private Class StoredDocument
        Public Guid As String
        Public UniqueId As Long
        Public Ubl As UblDocument
        Public SentOn As DateTime
        Public Status As Integer = 1
        Public StatusChangedOn As DateTime
        Public ReadOnly Payments As New JArray()
        Public Rejection As JObject
    End Class

    Private ReadOnly _tokens As New Dictionary(Of String, (Company As JObject, Expires As DateTime))
    Private ReadOnly _documents As New List(Of StoredDocument)
    Private _lastUniqueId As Long

    Public Function Handle(request As StubRequest) As StubResponse
        If request.Method <> "POST" Then Return Fail(405, "Dopuštena je samo metoda POST.")
        If request.Path.Equals("Token", StringComparison.OrdinalIgnoreCase) Then Return IssueToken(request)

        ' Every api/... call: the bearer token names the calling user's company.
        Dim company = Authorize(request)
        If company Is Nothing Then Return Fail(401, "Autorizacija nije uspjela: neispravan ili istekao token.")

        Dim body = request.JsonBody()
        Select Case request.Path.ToLowerInvariant()
            Case "api/sendinginvoice/sendsendinginvoiceubl" : Return SendInvoice(company, body)
            Case "api/sendinginvoice/getsendinginvoicelist" : Return List(company, body, sent:=True)
            Case "api/invoice/getinvoicelist" : Return List(company, body, sent:=False)
            Case "api/sendinginvoice/getsendinginvoice" : Return Document(company, body, True, Function(d) Ok("sendingInvoiceUBL", Base64(d.Ubl.Xml)))
            Case "api/sendinginvoice/getsendinginvoicestatus" : Return Document(company, body, True, Function(d) Ok("sendingInvoiceStatus", StatusOf(d)))
            Case "api/sendinginvoice/getsendinginvoicedetailvisualization" : Return Document(company, body, True, Function(d) Ok("sendingInvoiceDetailVisualization", Base64(d.Ubl.RenderText())))
            Case "api/invoice/getinvoice" : Return Document(company, body, False, Function(d) Ok("invoiceUBL", Base64(d.Ubl.Xml)))
            Case "api/invoice/getinvoicedetailvisualization" : Return Document(company, body, False, Function(d) Ok("invoiceDetailVisualization", Base64(d.Ubl.RenderText())))
            Case "api/invoice/setinvoicestatus" : Return Document(company, body, False, Function(d) SetStatus(d, body))
            Case "api/ereporting/addpaymentforsendinginvoice" : Return CompanyDocument(company, body, True, Function(d) AddPayment(d, body))
            Case "api/ereporting/rejectinvoice" : Return CompanyDocument(company, body, False, Function(d) Reject(d, body))
            Case "api/ams/checkparticipant" : Return CheckParticipant(body)
        End Select
        Return Fail(404, "Nepoznata metoda: " & request.Path)
    End Function

    ' ---- login ----

    Private Function IssueToken(request As StubRequest) As StubResponse
        Dim form = System.Web.HttpUtility.ParseQueryString(request.BodyText)
        If form("grant_type") <> "password" Then
            Return StubResponse.Json(400, New JObject From {{"error", "unsupported_grant_type"}})
        End If
        Dim company = Participants.FindBy("dbInformatika", "userName", If(form("username"), ""))
        If company Is Nothing OrElse CStr(company("dbInformatika")("password")) <> form("password") Then
            Return StubResponse.Json(400, New JObject From {{"error", "Neispravno korisničko ime ili lozinka."}})
        End If
        Dim token = Convert.ToBase64String(System.Guid.NewGuid().ToByteArray().Concat(System.Guid.NewGuid().ToByteArray()).ToArray())
        _tokens(token) = (company, DateTime.UtcNow.AddSeconds(TokenLifetimeSeconds))
        Return StubResponse.Json(200, New JObject From {
            {"access_token", token}, {"token_type", "bearer"}, {"expires_in", TokenLifetimeSeconds}})
    End Function

    Private Function Authorize(request As StubRequest) As JObject
        Dim header = If(request.Headers("Authorization"), "")
        If Not header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim entry As (Company As JObject, Expires As DateTime) = Nothing
        If Not _tokens.TryGetValue(header.Substring(7).Trim(), entry) OrElse entry.Expires < DateTime.UtcNow Then Return Nothing
        Return entry.Company
    End Function

    ' ---- sending ----

    Private Function SendInvoice(company As JObject, body As JObject) As StubResponse
        Dim failure = CheckCompanyGuid(company, body)
        If failure IsNot Nothing Then Return failure
        Dim xml As String
        Dim ubl As UblDocument
        Try
            xml = Encoding.UTF8.GetString(Convert.FromBase64String(CStr(body("base64EncodedUbl"))))
            ubl = UblDocument.Parse(xml)
        Catch ex As Exception
            Return Fail(400, "base64EncodedUbl nije ispravan UBL dokument (base64 kodirani XML).")
        End Try
        If ubl.SupplierOib <> CStr(company("oib")) Then
            Return Fail(400, "Izdavatelj računa (" & ubl.SupplierOib & ") nije tvrtka korisnika (" & CStr(company("oib")) & ").")
        End If
        If String.IsNullOrEmpty(ubl.BuyerOib) Then Return Fail(400, "U računu nije naveden primatelj (EndpointID kupca).")
        _lastUniqueId += 1
        Dim doc As New StoredDocument With {.Guid = System.Guid.NewGuid().ToString(), .UniqueId = _lastUniqueId,
                                            .Ubl = ubl, .SentOn = DateTime.Now, .StatusChangedOn = DateTime.Now}
        _documents.Add(doc)
        Dim reply = Ok("guid", doc.Guid)
        reply.Add("uniqueId", doc.UniqueId)
        Return StubResponse.Json(200, reply)
    End Function

    ' ---- lists: sent documents of the company / received ones, filtered ----

    Private Function List(company As JObject, body As JObject, sent As Boolean) As StubResponse
        Dim failure = CheckCompanyGuid(company, body)
        If failure IsNot Nothing Then Return failure
        Dim oib = CStr(company("oib"))
        Dim dateFrom, dateTo As DateTime
        Dim idFrom, idTo As Long
        Dim status As Integer
        If Not TryDate(body("dateFrom"), DateTime.MinValue, dateFrom) OrElse Not TryDate(body("dateTo"), DateTime.MaxValue, dateTo) Then
            Return Fail(400, "dateFrom/dateTo moraju biti u obliku yyyy-MM-dd.")
        End If
        If Not TryNumber(body("uniqueIdFrom"), Long.MinValue, idFrom) OrElse Not TryNumber(body("uniqueIdTo"), Long.MaxValue, idTo) Then
            Return Fail(400, "uniqueIdFrom/uniqueIdTo moraju biti cijeli brojevi.")
        End If
        Dim statusGiven = Not String.IsNullOrEmpty(CStr(body("invoiceStatus")))
        If statusGiven AndAlso Not Integer.TryParse(CStr(body("invoiceStatus")), status) Then
            Return Fail(400, "invoiceStatus mora biti cijeli broj.")
        End If

        Dim items As New JArray()
        For Each d In _documents.Where(Function(x) If(sent, x.Ubl.SupplierOib, x.Ubl.BuyerOib) = oib)
            If d.SentOn.Date < dateFrom OrElse d.SentOn.Date > dateTo Then Continue For
            If d.UniqueId < idFrom OrElse d.UniqueId > idTo Then Continue For
            If statusGiven AndAlso d.Status <> status Then Continue For
            Dim item = Summary(d)
            item.Add(If(sent, "buyerOib", "supplierOib"), If(sent, d.Ubl.BuyerOib, d.Ubl.SupplierOib))
            items.Add(item)
        Next
        Return StubResponse.Json(200, Ok(If(sent, "sendingInvoices", "invoices"), items))
    End Function

    Private Shared Function Summary(d As StoredDocument) As JObject
        Return New JObject From {
            {"guid", d.Guid}, {"uniqueId", d.UniqueId}, {"invoiceNumber", d.Ubl.Number}, {"documentType", d.Ubl.RootName},
            {"issueDate", d.Ubl.IssueDate}, {"sentDate", d.SentOn.ToString("yyyy-MM-ddTHH:mm:ss")},
            {"amount", d.Ubl.Amount}, {"invoiceStatus", d.Status}, {"invoiceStatusName", StatusNames(d.Status)}}
    End Function

    Private Shared Function StatusOf(d As StoredDocument) As JObject
        Return New JObject From {
            {"guid", d.Guid}, {"uniqueId", d.UniqueId}, {"invoiceNumber", d.Ubl.Number},
            {"status", d.Status}, {"statusName", StatusNames(d.Status)},
            {"statusChangedOn", d.StatusChangedOn.ToString("yyyy-MM-ddTHH:mm:ss")},
            {"payments", d.Payments.DeepClone()}, {"rejection", If(d.Rejection?.DeepClone(), JValue.CreateNull())}}
    End Function

    ' ---- one document, by guid: the sender's (sent = True) or the buyer's ----

    Private Function Document(company As JObject, body As JObject, sent As Boolean, answer As Func(Of StoredDocument, Object)) As StubResponse
        Dim guid = CStr(body("guid"))
        If String.IsNullOrEmpty(guid) Then Return Fail(400, "Nije naveden guid računa.")
        Dim oib = CStr(company("oib"))
        Dim d = _documents.FirstOrDefault(Function(x) String.Equals(x.Guid, guid, StringComparison.OrdinalIgnoreCase) AndAlso
                                                      If(sent, x.Ubl.SupplierOib, x.Ubl.BuyerOib) = oib)
        If d Is Nothing Then
            Return Fail(404, If(sent, "Izlazni", "Ulazni") & " račun " & guid & " nije pronađen za tvrtku " & oib & ".")
        End If
        Dim result = answer(d)
        Return If(TypeOf result Is StubResponse, DirectCast(result, StubResponse), StubResponse.Json(200, DirectCast(result, JObject)))
    End Function

    ' The e-reporting calls also name the company, which must be the user's.
    Private Function CompanyDocument(company As JObject, body As JObject, sent As Boolean, answer As Func(Of StoredDocument, Object)) As StubResponse
        Dim failure = CheckCompanyGuid(company, body)
        Return If(failure, Document(company, body, sent, answer))
    End Function

    Private Function SetStatus(d As StoredDocument, body As JObject) As Object
        Dim status As Integer
        If Not Integer.TryParse(CStr(body("invoiceStatus")), status) OrElse Not StatusNames.ContainsKey(status) Then
            Return Fail(400, "Nepoznat status računa: " & CStr(body("invoiceStatus")) & ".")
        End If
        ChangeStatus(d, status)
        Return Ok()
    End Function

    Private Function AddPayment(d As StoredDocument, body As JObject) As Object
        Dim paidOn As DateTime
        If Not DateTime.TryParseExact(CStr(body("paymentDate")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, paidOn) Then
            Return Fail(400, "paymentDate mora biti u obliku yyyy-MM-dd.")
        End If
        Dim amount As Decimal
        If body("paymentAmount") Is Nothing OrElse Not Decimal.TryParse(CStr(body("paymentAmount")), NumberStyles.Float, CultureInfo.InvariantCulture, amount) OrElse amount <= 0 Then
            Return Fail(400, "paymentAmount mora biti pozitivan iznos.")
        End If
        Dim inFull = body("markAsPaidInFull") IsNot Nothing AndAlso CBool(body("markAsPaidInFull"))
        d.Payments.Add(New JObject From {
            {"messageId", body("messageId")}, {"paymentDate", paidOn.ToString("yyyy-MM-dd")}, {"paymentAmount", amount},
            {"paymentMethod", body("paymentMethod")}, {"markAsPaidInFull", inFull}})
        If inFull Then ChangeStatus(d, StatusPaid)
        Return Ok("messageId", body("messageId"))
    End Function

    Private Function Reject(d As StoredDocument, body As JObject) As Object
        Dim description = CStr(body("rejectionReasonDescription"))
        If String.IsNullOrEmpty(description) Then Return Fail(400, "Nije naveden razlog odbijanja.")
        If d.Rejection IsNot Nothing Then Return Fail(409, "Račun " & d.Guid & " je već odbijen.")
        d.Rejection = New JObject From {
            {"messageId", body("messageId")}, {"rejectReasonType", body("rejectReasonType")},
            {"rejectionReasonDescription", description}, {"rejectedOn", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")}}
        ChangeStatus(d, StatusRejected)
        Return Ok("messageId", body("messageId"))
    End Function

    Private Shared Sub ChangeStatus(d As StoredDocument, status As Integer)
        d.Status = status
        d.StatusChangedOn = DateTime.Now
    End Sub

    ' ---- AMS: registered participant = listed in participants.json ----

    Private Function CheckParticipant(body As JObject) As StubResponse
        Dim identifier = CStr(body("identifier"))
        If String.IsNullOrEmpty(identifier) Then Return Fail(400, "Nije naveden identifier.")
        If CStr(body("scheme")) <> "9934" Then Return Fail(400, "Nepodržana shema identifikatora: " & CStr(body("scheme")) & ".")
        Return StubResponse.Json(200, Ok("isPublished", Participants.IsRegistered(identifier)))
    End Function

    ' ---- helpers ----

    ' companyGuid is the user's company, by its GUID or its OIB.
    Private Function CheckCompanyGuid(company As JObject, body As JObject) As StubResponse
        Dim given = CStr(body("companyGuid"))
        If String.IsNullOrEmpty(given) Then Return Fail(400, "Nije naveden companyGuid.")
        If String.Equals(given, CStr(company("dbInformatika")("companyGuid")), StringComparison.OrdinalIgnoreCase) OrElse given = CStr(company("oib")) Then
            Return Nothing
        End If
        Return Fail(403, "Korisnik nema pristup tvrtki " & given & ".")
    End Function

    Private Shared Function TryDate(value As JToken, fallback As DateTime, ByRef result As DateTime) As Boolean
        result = fallback
        If value Is Nothing OrElse String.IsNullOrEmpty(CStr(value)) Then Return True
        Return DateTime.TryParseExact(CStr(value), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    Private Shared Function TryNumber(value As JToken, fallback As Long, ByRef result As Long) As Boolean
        result = fallback
        If value Is Nothing OrElse String.IsNullOrEmpty(CStr(value)) Then Return True
        Return Long.TryParse(CStr(value), result)
    End Function

    Private Shared Function Base64(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    Private Shared Function Ok(Optional name As String = Nothing, Optional value As JToken = Nothing) As JObject
        Dim reply As New JObject()
        If name IsNot Nothing Then reply.Add(name, value)
        reply.Add("errorMessage", JValue.CreateNull())
        Return reply
    End Function

    Private Shared Function Fail(status As Integer, text As String) As StubResponse
        Return StubResponse.Json(status, New JObject From {{"errorMessage", text}})
    End Function
End Class
