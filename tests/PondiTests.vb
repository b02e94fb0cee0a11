Imports System.Text
Imports eRacunV2
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>Every Pondi job, run as a caller would against the in-process stand-in.</summary>
Public Class PondiTests
    Implements IClassFixture(Of StubFixture)

    ''' <summary>
    ''' One fixture, and so one server, is shared by all tests in the class; unique numbers and
    ''' distinct years keep their data apart.
    ''' </summary>
    Private ReadOnly _fixture As StubFixture
    ''' <summary>
    ''' The OIBs are read from TestData when the class is constructed, and xUnit constructs a new
    ''' instance for each test.
    ''' </summary>
    Private ReadOnly SellerOib As String = CStr(Seller("oib"))
    Private ReadOnly BuyerOib As String = CStr(Buyer("oib"))

    Public Sub New(fixture As StubFixture)
        _fixture = fixture
    End Sub

    Private Function Client(apiKey As String) As Pondi
        ' Pondi authenticates only with ApiKey; each company's key sits in its "pondi" JSON block.
        Return New Pondi With {.ServiceUrl = _fixture.Url("pondi"), .ApiKey = apiKey}
    End Function

    Private Function AsSeller() As Pondi
        Return Client(CStr(Seller("pondi")("apiKey")))
    End Function

    Private Function AsBuyer() As Pondi
        Return Client(CStr(Buyer("pondi")("apiKey")))
    End Function

    Private Shared Function NewNumber() As String
        ' "R-" plus 8 hex digits of a new GUID, unique across the tests sharing the server.
        Return "R-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>The seller sends an invoice; returns the id the service gave it.</summary>
    Private Function SendInvoice(number As String, Optional issueDate As String = "2026-12-01") As String
        Dim seller = AsSeller()
        ' Send returns a Boolean. "Test-001" is the software id, which must not be empty.
        ' ErrorMessage is passed as the assertion message so a failure shows the service text.
        Assert.True(seller.Send(Invoice(number, issueDate:=issueDate), "Test-001"), seller.ErrorMessage)
        ' The new document's id is in the lowercase "id" key.
        Return CStr(JObject.Parse(seller.ServiceResponseRaw)("id"))
    End Function

    Private Shared Function Numbers(listJson As String) As List(Of String)
        ' documentId in list replies holds the invoice number, e.g. "R-…", not the service id, so
        ' it is compared with the numbers the tests made.
        Return JArray.Parse(listJson).Select(Function(d) CStr(d("documentId"))).ToList()
    End Function

    Private Shared Function RequestsOf(client As Pondi) As JArray
        ' Requests replies with an object whose "requests" key holds the array.
        Return CType(JObject.Parse(client.ServiceResponseRaw)("requests"), JArray)
    End Function

    <Fact>
    Public Sub Ping_ConfirmsTheService()
        Dim pondi = AsSeller()
        Assert.True(pondi.Ping(), pondi.ErrorMessage)
        Assert.Equal("", pondi.ErrorMessage)
        ' Ping returns True with an empty ErrorMessage and the reply status "OK".
        Assert.Equal("OK", CStr(JObject.Parse(pondi.ServiceResponseRaw)("status")))
    End Sub

    <Fact>
    Public Sub Send_ThenBuyerGetsTheDocument()
        Dim number = NewNumber()
        Dim seller = AsSeller()
        Assert.True(seller.Send(Invoice(number), "Test-001"), seller.ErrorMessage)
        Dim id = CStr(JObject.Parse(seller.ServiceResponseRaw)("id"))
        Assert.False(String.IsNullOrEmpty(id))

        Dim buyer = AsBuyer()
        Assert.True(buyer.GetDocument(id), buyer.ErrorMessage)
        ' The document comes back as an XML string inside the JSON "document" field.
        Assert.Contains("<cbc:ID>" & number & "</cbc:ID>", CStr(JObject.Parse(buyer.ServiceResponseRaw)("document")))
    End Sub

    <Fact>
    Public Sub Visualization_RendersTheStoredDocument()
        Dim number = NewNumber()
        Dim id = SendInvoice(number)
        Dim buyer = AsBuyer()
        Assert.True(buyer.Visualization(id), buyer.ErrorMessage)
        ' The "pdf" field is Base64. Decoding it as UTF-8 text lets the test search it for the
        ' number and "Kupac: " followed by the buyer OIB.
        Dim text = Encoding.UTF8.GetString(Convert.FromBase64String(CStr(JObject.Parse(buyer.ServiceResponseRaw)("pdf"))))
        Assert.Contains(number, text)
        Assert.Contains("Kupac: " & BuyerOib, text)
    End Sub

    <Fact>
    Public Sub Incoming_BuyerSeesSentDocuments_FilteredByDateAndStatus()
        Dim early = NewNumber(), late = NewNumber()
        ' Years 2031 here and 2032 in the Outgoing test are used by no other test, so their date
        ' ranges hold only these invoices.
        SendInvoice(early, "2031-03-10")
        Dim lateId = SendInvoice(late, "2031-03-20")
        Dim buyer = AsBuyer()
        Assert.True(buyer.ChangeStatus(lateId, "ACCEPTED"), buyer.ErrorMessage)

        ' The range 01.03–15.03.2031 covers the issue date 10.03 but not 20.03, so early is listed
        ' and late is not.
        Assert.True(buyer.Incoming("01.03.2031", "15.03.2031"), buyer.ErrorMessage)
        Assert.Contains(early, Numbers(buyer.ServiceResponseRaw))
        Assert.DoesNotContain(late, Numbers(buyer.ServiceResponseRaw))

        ' Only late was accepted, so the status filter lists it alone.
        Assert.True(buyer.Incoming(status:="ACCEPTED"), buyer.ErrorMessage)
        Assert.Contains(late, Numbers(buyer.ServiceResponseRaw))
        Assert.DoesNotContain(early, Numbers(buyer.ServiceResponseRaw))
    End Sub

    <Fact>
    Public Sub Outgoing_SellerSeesSentDocuments_FilteredByDateAndStatus()
        Dim early = NewNumber(), late = NewNumber()
        SendInvoice(early, "2032-05-10")
        Dim lateId = SendInvoice(late, "2032-05-20")
        Assert.True(AsBuyer().ChangeStatus(lateId, "REJECTED", "Pogrešan iznos"))

        Dim seller = AsSeller()
        ' 16.05–31.05.2032 covers only late, issued 20.05.
        Assert.True(seller.Outgoing("16.05.2032", "31.05.2032"), seller.ErrorMessage)
        Assert.Contains(late, Numbers(seller.ServiceResponseRaw))
        Assert.DoesNotContain(early, Numbers(seller.ServiceResponseRaw))

        ' late is now REJECTED, so only early is still SENT.
        Assert.True(seller.Outgoing(status:="SENT"), seller.ErrorMessage)
        Assert.Contains(early, Numbers(seller.ServiceResponseRaw))
        Assert.DoesNotContain(late, Numbers(seller.ServiceResponseRaw))

        ' The seller's own inbox does not show what it sent.
        Assert.True(seller.Incoming(), seller.ErrorMessage)
        Assert.DoesNotContain(early, Numbers(seller.ServiceResponseRaw))
    End Sub

    <Fact>
    Public Sub ChangeStatus_IsSeenByALaterStatus()
        Dim id = SendInvoice(NewNumber())
        Dim seller = AsSeller()
        ' A freshly sent document reports status "SENT".
        Assert.True(seller.Status(id), seller.ErrorMessage)
        Assert.Equal("SENT", CStr(JObject.Parse(seller.ServiceResponseRaw)("status")))

        Dim buyer = AsBuyer()
        ' The partial amount goes in as the Double 50.25 and is read back below as the Decimal
        ' 50.25D.
        Assert.True(buyer.ChangeStatus(id, "PARTIALLY_PAID", "Prva rata", 50.25), buyer.ErrorMessage)

        Assert.True(seller.Status(id), seller.ErrorMessage)
        Dim status = JObject.Parse(seller.ServiceResponseRaw)
        Assert.Equal("PARTIALLY_PAID", CStr(status("status")))
        Assert.Equal("Prva rata", CStr(status("note")))
        Assert.Equal(50.25D, CDec(status("partialPaymentAmount")))
    End Sub

    <Fact>
    Public Sub Validate_TrueForAGoodDocument_FalseWithTheErrorsForABrokenOne()
        Dim pondi = AsSeller()
        Assert.True(pondi.Validate(Invoice(NewNumber())), pondi.ErrorMessage)
        ' A valid document gives an empty "Errors" array.
        Assert.Empty(JObject.Parse(pondi.ServiceResponseRaw)("Errors"))

        ' Empty number and empty buyer OIB: the service returns exactly two errors, one naming
        ' cbc:ID and one naming the buyer.
        Assert.False(pondi.Validate(Invoice("", buyerOib:="")))
        Assert.Equal("GREŠKA: XML nije prošao validaciju!", pondi.ErrorMessage)
        Dim errors = JObject.Parse(pondi.ServiceResponseRaw)("Errors").Select(Function(e) CStr(e)).ToList()
        Assert.Equal(2, errors.Count)
        Assert.Contains(errors, Function(e) e.Contains("cbc:ID"))
        Assert.Contains(errors, Function(e) e.Contains("buyer"))
    End Sub

    <Fact>
    Public Sub ReportDocument_IsListedByRequests()
        Dim number = NewNumber()
        Dim seller = AsSeller()
        Assert.True(seller.ReportDocument(Invoice(number, issueDate:="2026-11-05"), "INVOICE"), seller.ErrorMessage)
        Dim responseId = CStr(JObject.Parse(seller.ServiceResponseRaw)("responseId"))

        ' Filters by number, year and type "REPORT". The number is unique, so a single record is
        ' expected.
        Assert.True(seller.Requests(number, "2026", type:="REPORT"), seller.ErrorMessage)
        Dim found = Assert.Single(RequestsOf(seller))
        Assert.Equal(responseId, CStr(found("responseId")))
        Assert.Equal("INVOICE", CStr(found("documentType")))
    End Sub

    <Fact>
    Public Sub PaidAndRejected_ForASentDocument_AreListedByRequests()
        Dim number = NewNumber()
        Dim id = SendInvoice(number)
        Dim seller = AsSeller(), buyer = AsBuyer()
        ' Argument order differs from MojERacun: amount, date, method. Rejected takes date,
        ' reason, then code.
        Assert.True(seller.Paid(id, 125.0, "15.12.2026", "T"), seller.ErrorMessage)
        Assert.True(buyer.Rejected(id, "16.12.2026", "Roba nije isporučena", "N"), buyer.ErrorMessage)

        Assert.True(seller.Requests(number, "2026"), seller.ErrorMessage)
        Dim records = RequestsOf(seller)
        ' Records come back in creation order, PAID then REJECTED, with dates in ISO form.
        Assert.Equal({"PAID", "REJECTED"}, records.Select(Function(r) CStr(r("type"))).ToArray())
        Assert.Equal("2026-12-15", CStr(records(0)("paymentDate")))
        Assert.Equal("Roba nije isporučena", CStr(records(1)("rejectionReason")))
        Assert.Equal(id, CStr(records(1)("id")))
    End Sub

    <Fact>
    Public Sub PaidAndRejectedWithoutId_AreListedByRequests()
        Dim number = NewNumber()
        Dim seller = AsSeller(), buyer = AsBuyer()
        ' Arguments: amount, payment date, method, buyer OIB, number, issue date, seller OIB.
        Assert.True(seller.PaidWithoutId(80.5, "10.10.2025", "T", BuyerOib, number, "01.10.2025", SellerOib), seller.ErrorMessage)
        Assert.True(buyer.RejectedWithoutId("11.10.2025", "Dupli račun", "N", BuyerOib, number, "01.10.2025", SellerOib), buyer.ErrorMessage)

        ' The OIBs are given with an "HR" prefix. The buyer's query also lists the seller's PAID
        ' record, so two are expected.
        Assert.True(buyer.Requests(number, "2025", "HR" & SellerOib, "HR" & BuyerOib), buyer.ErrorMessage)
        Dim records = RequestsOf(buyer)
        Assert.Equal(2, records.Count)
        Assert.Equal(80.5D, CDec(records(0)("paidAmount")))
        ' The issue date 01.10.2025 comes back as 2025-10-01.
        Assert.Equal("2025-10-01", CStr(records(1)("issueDate")))

        Assert.True(buyer.Requests(number, "2025", type:="REJECTED"), buyer.ErrorMessage)
        Assert.Equal("Dupli račun", CStr(Assert.Single(RequestsOf(buyer))("rejectionReason")))
    End Sub

    <Fact>
    Public Sub Check_ZeroForARegisteredCompany_OneForAnUnknown()
        Dim pondi = AsSeller()
        ' Unlike MojERacun, an unknown company gives 1 with no error message, not a failure.
        Assert.Equal(0, pondi.Check(BuyerOib))
        Assert.Equal(1, pondi.Check(UnknownOib))
        Assert.Equal("", pondi.ErrorMessage)
    End Sub

    ' --- error paths ---

    <Fact>
    Public Sub WrongApiKey_TheServiceErrorReachesErrorMessage()
        Dim pondi = Client("no-such-key")
        Assert.False(pondi.Ping())
        Assert.Equal("GREŠKA: Invalid API key.", pondi.ErrorMessage)
        ' A bad key fails even Ping. The service's JSON "error" text becomes ErrorMessage, and the
        ' raw reply is kept.
        Assert.Contains("""error""", pondi.ServiceResponseRaw)
    End Sub

    <Fact>
    Public Sub EmptyRequiredParameter_FailsWithoutARequest()
        Dim number = NewNumber()
        Dim seller = AsSeller()
        ' An empty software id is refused before sending; the Outgoing check below confirms
        ' nothing was stored.
        Assert.False(seller.Send(Invoice(number), ""))
        Assert.Equal("GREŠKA: Neispravan softwareId!", seller.ErrorMessage)
        Assert.Equal("", seller.ServiceResponseRaw)
        Assert.True(seller.Outgoing())
        Assert.DoesNotContain(number, Numbers(seller.ServiceResponseRaw))

        ' An empty identifier gives 2, a local error distinct from 1 for an unknown company.
        Assert.Equal(2, seller.Check(""))
        Assert.Equal("GREŠKA: Neispravan identifier tvrtke!", seller.ErrorMessage)
    End Sub

    <Fact>
    Public Sub UnknownDocumentId_IsReportedByTheService()
        ' A random GUID that no send ever produced.
        Dim unknown = Guid.NewGuid().ToString()
        Dim pondi = AsBuyer()
        Assert.False(pondi.GetDocument(unknown))
        Assert.Equal("GREŠKA: Document " & unknown & " not found.", pondi.ErrorMessage)

        ' Paid on an unknown id reports the same service error as GetDocument.
        Assert.False(pondi.Paid(unknown, 10.0, "01.12.2026", "T"))
        Assert.Equal("GREŠKA: Document " & unknown & " not found.", pondi.ErrorMessage)
    End Sub

End Class
