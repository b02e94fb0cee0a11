' Stand-in for the Pondi e-invoice exchange (api/v2), served under /pondi/. Not the real service:
' it keeps the sent documents, their statuses and the e-reporting requests in memory and knows
' only the demo companies of participants.json. Every call needs "Authorization: <ApiKey>" of a
' company there (else 401); errors are 4xx with {"error":"text"}, which is where the client reads
' them. Dates arrive as yyyy-MM-dd, the list filters as yyyy-MM-ddTHH:mm:ss.
Imports System.Globalization
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class PondiStub

    Private Class StoredDocument
        Public Id As String
        Public Ubl As UblDocument
        Public SoftwareId As String
        Public Sent As DateTime
        Public Status As String = "SENT"
        Public ChangedOn As String
        Public Note As String
        Public PartialPaymentAmount As Decimal?
        Public History As New JArray()
    End Class

    Private ReadOnly _documents As New List(Of StoredDocument)
    ' The e-reporting requests: reports, payments and rejections, in the order received.
    Private ReadOnly _requests As New List(Of JObject)

    Public Function Handle(request As StubRequest) As StubResponse
        Dim company = Participants.FindBy("pondi", "apiKey", If(request.Headers("Authorization"), ""))
        If company Is Nothing OrElse String.IsNullOrEmpty(request.Headers("Authorization")) Then
            Return Fail(401, "Invalid API key.")
        End If
        Dim oib = CStr(company("oib"))
        Dim path = request.Path.Trim("/"c)
        If Not path.StartsWith("api/v2/", StringComparison.OrdinalIgnoreCase) Then Return Fail(404, "Unknown call: " & path)
        Dim parts = path.Substring(7).Split("/"c)
        Dim name = String.Join("/", parts.Take(2)).ToLowerInvariant()
        Dim id = If(parts.Length > 2, Uri.UnescapeDataString(parts(2)), Nothing)
        Dim isGet = request.Method = "GET"

        Select Case True
            Case name = "ping" AndAlso isGet
                Return Ok(New JObject From {{"status", "OK"}})
            Case name = "document/send" AndAlso Not isGet
                Return Send(oib, request.JsonBody())
            Case name = "document/get" AndAlso isGet AndAlso id IsNot Nothing
                Return WithDocument(oib, id, Function(d) Ok(New JObject From {{"id", d.Id}, {"document", d.Ubl.Xml}}))
            Case name = "document/visualization" AndAlso isGet AndAlso id IsNot Nothing
                Return WithDocument(oib, id, Function(d) Ok(New JObject From {{"id", d.Id},
                    {"pdf", Convert.ToBase64String(Encoding.UTF8.GetBytes(d.Ubl.RenderText()))},
                    {"note", "stand-in: base64 of a plain-text rendering, not a PDF"}}))
            Case name = "document/incoming" AndAlso isGet
                Return List(request, Function(d) d.Ubl.BuyerOib = oib)
            Case name = "document/outgoing" AndAlso isGet
                Return List(request, Function(d) d.Ubl.SupplierOib = oib)
            Case name = "document/status" AndAlso isGet AndAlso id IsNot Nothing
                Return WithDocument(oib, id, Function(d) Ok(StatusOf(d)))
            Case name = "document/changestatus" AndAlso Not isGet AndAlso id IsNot Nothing
                Return WithDocument(oib, id, Function(d) ChangeStatus(d, request.JsonBody()))
            Case name = "document/validate" AndAlso Not isGet
                Dim errors = Validate(CStr(request.JsonBody()("document")))
                Return Ok(New JObject From {{"Errors", New JArray(errors.ToArray())}})
            Case name = "ereporting/reportdocument" AndAlso Not isGet
                Return Report(oib, request.JsonBody())
            Case (name = "ereporting/paid" OrElse name = "ereporting/rejected") AndAlso Not isGet
                Return Record(oib, If(name.EndsWith("paid"), "PAID", "REJECTED"), id, request.JsonBody())
            Case name = "ereporting/requests" AndAlso isGet
                Return Requests(oib, request)
            Case name = "ams/check" AndAlso Not isGet
                Dim body = request.JsonBody()
                If CStr(body("schema")) <> "9934" Then Return Fail(400, "Unsupported identifier schema: " & CStr(body("schema")))
                If String.IsNullOrEmpty(CStr(body("identifier"))) Then Return Fail(400, "identifier is required.")
                Return Ok(New JObject From {{"publishedOnAms", Participants.IsRegistered(StripVat(CStr(body("identifier"))))}})
        End Select
        Return Fail(404, "Unknown call: " & request.Method & " " & path)
    End Function

    ' --- documents ---

    Private Function Send(oib As String, body As JObject) As StubResponse
        Dim xml = CStr(body("document"))
        If String.IsNullOrEmpty(CStr(body("softwareId"))) Then Return Fail(400, "softwareId is required.")
        Dim errors = Validate(xml)
        If errors.Count > 0 Then Return Fail(400, "Document is not valid: " & String.Join(" ", errors))
        Dim ubl = UblDocument.Parse(xml)
        If ubl.SupplierOib <> oib Then Return Fail(403, "The supplier " & ubl.SupplierOib & " is not the company of this API key.")
        If Not Participants.IsRegistered(ubl.BuyerOib) Then Return Fail(400, "The buyer " & ubl.BuyerOib & " is not a registered participant.")
        If _documents.Any(Function(d) d.Ubl.SupplierOib = oib AndAlso d.Ubl.Number = ubl.Number AndAlso d.Ubl.Year = ubl.Year) Then
            Return Fail(409, "Document " & ubl.Number & " was already sent.")
        End If
        Dim doc As New StoredDocument With {.Id = Guid.NewGuid().ToString(), .Ubl = ubl, .SoftwareId = CStr(body("softwareId")), .Sent = DateTime.Now}
        doc.ChangedOn = doc.Sent.ToString("yyyy-MM-ddTHH:mm:ss")
        doc.History.Add(New JObject From {{"status", doc.Status}, {"changedOn", doc.ChangedOn}})
        _documents.Add(doc)
        Return Ok(New JObject From {{"id", doc.Id}, {"status", doc.Status}})
    End Function

    ''' <summary>Runs the call on the stored document, if it exists and the company is a party.</summary>
    Private Function WithDocument(oib As String, id As String, action As Func(Of StoredDocument, StubResponse)) As StubResponse
        Dim doc = _documents.FirstOrDefault(Function(d) d.Id = id)
        If doc Is Nothing Then Return Fail(404, "Document " & id & " not found.")
        If doc.Ubl.SupplierOib <> oib AndAlso doc.Ubl.BuyerOib <> oib Then Return Fail(403, "Document " & id & " does not belong to this company.")
        Return action(doc)
    End Function

    Private Function List(request As StubRequest, mine As Func(Of StoredDocument, Boolean)) As StubResponse
        Dim from, until As DateTime
        Dim q = request.Query
        If Not TryDate(q("issuedFrom"), "yyyy-MM-ddTHH:mm:ss", from, DateTime.MinValue) Then Return Fail(400, "issuedFrom must be yyyy-MM-ddTHH:mm:ss.")
        If Not TryDate(q("issuedTo"), "yyyy-MM-ddTHH:mm:ss", until, DateTime.MaxValue) Then Return Fail(400, "issuedTo must be yyyy-MM-ddTHH:mm:ss.")
        Dim status = q("status")
        Dim result As New JArray()
        For Each d In _documents.Where(mine)
            Dim issued As DateTime
            DateTime.TryParseExact(d.Ubl.IssueDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, issued)
            If issued < from OrElse issued > until Then Continue For
            If Not String.IsNullOrEmpty(status) AndAlso Not String.Equals(d.Status, status, StringComparison.OrdinalIgnoreCase) Then Continue For
            result.Add(New JObject From {{"id", d.Id}, {"documentId", d.Ubl.Number}, {"issueDate", d.Ubl.IssueDate},
                {"status", d.Status}, {"documentType", d.Ubl.RootName}, {"supplierPartyId", d.Ubl.SupplierOib},
                {"customerPartyId", d.Ubl.BuyerOib}, {"amount", d.Ubl.Amount}, {"sent", d.Sent.ToString("yyyy-MM-ddTHH:mm:ss")}})
        Next
        Return New StubResponse With {.Body = result.ToString(Newtonsoft.Json.Formatting.None)}
    End Function

    Private Function StatusOf(d As StoredDocument) As JObject
        Return New JObject From {{"id", d.Id}, {"documentId", d.Ubl.Number}, {"status", d.Status}, {"changedOn", d.ChangedOn},
            {"note", d.Note}, {"partialPaymentAmount", If(d.PartialPaymentAmount.HasValue, CType(d.PartialPaymentAmount.Value, JToken), JValue.CreateNull())},
            {"history", d.History.DeepClone()}}
    End Function

    Private Function ChangeStatus(d As StoredDocument, body As JObject) As StubResponse
        Dim status = CStr(body("status"))
        If String.IsNullOrEmpty(status) Then Return Fail(400, "status is required.")
        Dim changedOn As DateTime
        If body("changedOn")?.Type = JTokenType.Date Then
            changedOn = body("changedOn").Value(Of DateTime)()
        ElseIf Not DateTime.TryParse(CStr(body("changedOn")), CultureInfo.InvariantCulture, DateTimeStyles.None, changedOn) Then
            Return Fail(400, "changedOn is required as a date and time.")
        End If
        d.Status = status
        d.ChangedOn = changedOn.ToString("yyyy-MM-ddTHH:mm:ss.fff")
        d.Note = CStr(body("note"))
        d.PartialPaymentAmount = If(body("partialPaymentAmount") Is Nothing, CType(Nothing, Decimal?), CDec(body("partialPaymentAmount")))
        d.History.Add(New JObject From {{"status", d.Status}, {"changedOn", d.ChangedOn}, {"note", d.Note}})
        Return Ok(StatusOf(d))
    End Function

    ''' <summary>The checks of document/validate; an empty list means valid.</summary>
    Private Function Validate(xml As String) As List(Of String)
        Dim errors As New List(Of String)
        If String.IsNullOrWhiteSpace(xml) Then
            errors.Add("document is required.")
            Return errors
        End If
        Dim ubl As UblDocument
        Try
            ubl = UblDocument.Parse(xml)
        Catch ex As Exception
            errors.Add("The document is not well-formed XML: " & ex.Message)
            Return errors
        End Try
        If ubl.RootName <> "Invoice" AndAlso ubl.RootName <> "CreditNote" Then errors.Add("The root element must be Invoice or CreditNote, not " & ubl.RootName & ".")
        If String.IsNullOrEmpty(ubl.Number) Then errors.Add("cbc:ID (the document number) is missing.")
        Dim issued As DateTime
        If String.IsNullOrEmpty(ubl.IssueDate) Then
            errors.Add("cbc:IssueDate is missing.")
        ElseIf Not DateTime.TryParseExact(ubl.IssueDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, issued) Then
            errors.Add("cbc:IssueDate must be yyyy-MM-dd.")
        End If
        If String.IsNullOrEmpty(ubl.SupplierOib) Then errors.Add("The supplier's cbc:EndpointID is missing.")
        If String.IsNullOrEmpty(ubl.BuyerOib) Then errors.Add("The buyer's cbc:EndpointID is missing.")
        Return errors
    End Function

    ' --- e-reporting ---

    Private Function Report(oib As String, body As JObject) As StubResponse
        Dim type = CStr(body("type"))
        If String.IsNullOrEmpty(type) Then Return Fail(400, "type is required.")
        Dim errors = Validate(CStr(body("document")))
        If errors.Count > 0 Then Return Fail(400, "Document is not valid: " & String.Join(" ", errors))
        Dim ubl = UblDocument.Parse(CStr(body("document")))
        If ubl.SupplierOib <> oib AndAlso ubl.BuyerOib <> oib Then Return Fail(403, "This company is not a party of document " & ubl.Number & ".")
        Dim rec = NewRecord(oib, "REPORT", ubl.Number, ubl.IssueDate, ubl.SupplierOib, ubl.BuyerOib)
        rec("documentType") = type
        rec("amount") = ubl.Amount
        Return Ok(New JObject From {{"responseId", rec("responseId")}})
    End Function

    ''' <summary>A payment (PAID) or rejection (REJECTED), of a stored document (id) or one given by its fields.</summary>
    Private Function Record(oib As String, kind As String, id As String, body As JObject) As StubResponse
        Dim number, issueDate, supplier, buyer As String
        Dim documentRef As String = Nothing
        If id IsNot Nothing Then
            Dim doc = _documents.FirstOrDefault(Function(d) d.Id = id)
            If doc Is Nothing Then Return Fail(404, "Document " & id & " not found.")
            If doc.Ubl.SupplierOib <> oib AndAlso doc.Ubl.BuyerOib <> oib Then Return Fail(403, "Document " & id & " does not belong to this company.")
            number = doc.Ubl.Number : issueDate = doc.Ubl.IssueDate : supplier = doc.Ubl.SupplierOib : buyer = doc.Ubl.BuyerOib
            documentRef = doc.Id
        Else
            number = CStr(body("documentId")) : supplier = StripVat(CStr(body("supplierPartyId"))) : buyer = StripVat(CStr(body("customerPartyId")))
            If String.IsNullOrEmpty(number) OrElse String.IsNullOrEmpty(supplier) OrElse String.IsNullOrEmpty(buyer) Then
                Return Fail(400, "documentId, supplierPartyId and customerPartyId are required.")
            End If
            If Not IsDay(CStr(body("issueDate"))) Then Return Fail(400, "issueDate must be yyyy-MM-dd.")
            issueDate = CStr(body("issueDate"))
            If supplier <> oib AndAlso buyer <> oib Then Return Fail(403, "This company is not a party of document " & number & ".")
        End If

        Dim rec As JObject
        If kind = "PAID" Then
            If Not IsDay(CStr(body("paymentDate"))) Then Return Fail(400, "paymentDate must be yyyy-MM-dd.")
            If String.IsNullOrEmpty(CStr(body("paymentType"))) Then Return Fail(400, "paymentType is required.")
            If body("paidAmount") Is Nothing Then Return Fail(400, "paidAmount is required.")
            rec = NewRecord(oib, kind, number, issueDate, supplier, buyer)
            rec("paidAmount") = CDec(body("paidAmount"))
            rec("paymentDate") = CStr(body("paymentDate"))
            rec("paymentType") = CStr(body("paymentType"))
        Else
            If Not IsDay(CStr(body("rejectionDate"))) Then Return Fail(400, "rejectionDate must be yyyy-MM-dd.")
            If String.IsNullOrEmpty(CStr(body("rejectionReason"))) OrElse String.IsNullOrEmpty(CStr(body("rejectionType"))) Then
                Return Fail(400, "rejectionReason and rejectionType are required.")
            End If
            rec = NewRecord(oib, kind, number, issueDate, supplier, buyer)
            rec("rejectionDate") = CStr(body("rejectionDate"))
            rec("rejectionReason") = CStr(body("rejectionReason"))
            rec("rejectionType") = CStr(body("rejectionType"))
        End If
        rec("id") = documentRef
        Return Ok(New JObject From {{"responseId", rec("responseId")}})
    End Function

    Private Function NewRecord(oib As String, kind As String, number As String, issueDate As String, supplier As String, buyer As String) As JObject
        Dim rec As New JObject From {{"responseId", Guid.NewGuid().ToString()}, {"type", kind}, {"documentId", number},
            {"issueDate", issueDate}, {"issueYear", issueDate.Substring(0, 4)}, {"supplierPartyVATId", "HR" & supplier},
            {"customerPartyVATId", "HR" & buyer}, {"requestedBy", oib}, {"received", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")}}
        _requests.Add(rec)
        Return rec
    End Function

    Private Function Requests(oib As String, request As StubRequest) As StubResponse
        Dim q = request.Query
        If String.IsNullOrEmpty(q("documentId")) OrElse String.IsNullOrEmpty(q("issueYear")) Then Return Fail(400, "documentId and issueYear are required.")
        Dim found = _requests.Where(Function(r) CStr(r("documentId")) = q("documentId") AndAlso CStr(r("issueYear")) = q("issueYear") AndAlso
            (StripVat(CStr(r("supplierPartyVATId"))) = oib OrElse StripVat(CStr(r("customerPartyVATId"))) = oib) AndAlso
            (String.IsNullOrEmpty(q("supplierPartyVATId")) OrElse StripVat(q("supplierPartyVATId")) = StripVat(CStr(r("supplierPartyVATId")))) AndAlso
            (String.IsNullOrEmpty(q("customerPartyVATId")) OrElse StripVat(q("customerPartyVATId")) = StripVat(CStr(r("customerPartyVATId")))) AndAlso
            (String.IsNullOrEmpty(q("type")) OrElse String.Equals(q("type"), CStr(r("type")), StringComparison.OrdinalIgnoreCase)))
        Return Ok(New JObject From {{"requests", New JArray(found.Select(Function(r) r.DeepClone()).ToArray())}})
    End Function

    ' --- helpers ---

    ''' <summary>An OIB given with or without the "HR" VAT prefix.</summary>
    Private Shared Function StripVat(value As String) As String
        If value IsNot Nothing AndAlso value.StartsWith("HR", StringComparison.OrdinalIgnoreCase) Then Return value.Substring(2)
        Return value
    End Function

    ''' <summary>Parses an optional date in the given form; an absent value gives the fallback.</summary>
    Private Shared Function TryDate(value As String, format As String, ByRef result As DateTime, fallback As DateTime) As Boolean
        If String.IsNullOrEmpty(value) Then
            result = fallback
            Return True
        End If
        Return DateTime.TryParseExact(value, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    Private Shared Function IsDay(value As String) As Boolean
        Dim day As DateTime
        Return DateTime.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, day)
    End Function

    Private Shared Function Ok(value As JObject) As StubResponse
        Return StubResponse.Json(200, value)
    End Function

    Private Shared Function Fail(status As Integer, message As String) As StubResponse
        Return StubResponse.Json(status, New JObject From {{"error", message}})
    End Function
End Class
