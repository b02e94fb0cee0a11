Imports System.Globalization
Imports System.Text
Imports eRacunV2
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>DbInformatika against its in-process stand-in, the way a caller uses it.</summary>
Public Class DbInformatikaTests
    Implements IClassFixture(Of StubFixture)

    ''' <summary>
    ''' Base address of the "dbinformatika" endpoint from the shared StubFixture. Each test builds
    ''' its own clients against it.
    ''' </summary>
    Private ReadOnly _url As String
    ''' <summary>
    ''' Company guids come from the test data of each party and are read once for the whole class.
    ''' They are passed wherever an operation names the company it acts for.
    ''' </summary>
    Private Shared ReadOnly SellerGuid As String = CStr(Seller("dbInformatika")("companyGuid"))
    Private Shared ReadOnly BuyerGuid As String = CStr(Buyer("dbInformatika")("companyGuid"))
    ''' <summary>
    ''' The dd.MM.yyyy text that the list filters take as dates. InvariantCulture keeps the output
    ''' free of culture-specific calendars or digits. The value is computed once, when the class is
    ''' first used.
    ''' </summary>
    Private Shared ReadOnly Today As String = DateTime.Today.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)

    Public Sub New(fixture As StubFixture)
        _url = fixture.Url("dbinformatika")
    End Sub

    ' ---- helpers ----

    Private Function LoggedIn(company As JObject) As DbInformatika
        ' Each call logs in afresh. The client's ErrorMessage is the assertion message, so a
        ' failed login shows the service's reason.
        Dim client As New DbInformatika With {.ServiceUrl = _url}
        Dim ok As Boolean = client.Token(CStr(company("dbInformatika")("userName")), CStr(company("dbInformatika")("password")))
        Assert.True(ok, client.ErrorMessage)
        Return client
    End Function

    ''' <summary>
    ''' Parses whatever the client last received. It only makes sense after a request, and it throws
    ''' if that reply is not a JSON object.
    ''' </summary>
    Private Shared Function Reply(client As DbInformatika) As JObject
        Return JObject.Parse(client.ServiceResponseRaw)
    End Function

    Private Shared Function NewNumber() As String
        ' For example "R-3f9a01c2": eight hex characters of a new GUID. This keeps each invoice
        ' number distinct across tests that share one service instance, so searches by number or
        ' uniqueId find only this test's document.
        Return "R-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>The seller sends a new invoice to the buyer; returns its guid and uniqueId.</summary>
    Private Function SendNew(number As String, Optional amount As String = "125.00") As (Guid As String, UniqueId As String)
        ' Logs in as the seller and sends the invoice with the given amount. Both values of the
        ' returned pair are read from the same send reply: guid addresses the document, and
        ' uniqueId feeds the uniqueId range filters.
        Dim seller = LoggedIn(TestData.Seller)
        Assert.True(seller.SendSendingInvoiceUbl(SellerGuid, Invoice(number, amount:=amount)), seller.ErrorMessage)
        Return (CStr(Reply(seller)("guid")), CStr(Reply(seller)("uniqueId")))
    End Function

    ''' <summary>
    ''' Document bodies arrive as base64 of UTF-8 text.
    ''' </summary>
    Private Shared Function Decode(base64 As JToken) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(CStr(base64)))
    End Function

    ''' <summary>
    ''' Reads the status as the seller, so tests can confirm that an action by the buyer is visible
    ''' from the other side.
    ''' </summary>
    Private Function SenderStatus(guid As String) As JObject
        Dim seller = LoggedIn(TestData.Seller)
        Assert.True(seller.GetSendingInvoiceStatus(guid), seller.ErrorMessage)
        Return CType(Reply(seller)("sendingInvoiceStatus"), JObject)
    End Function

    ' ---- one test a job ----

    <Fact>
    Public Sub Token_SetsTheIssuedAccessToken()
        Dim client As New DbInformatika With {.ServiceUrl = _url}
        Dim ok As Boolean = client.Token(CStr(Seller("dbInformatika")("userName")), CStr(Seller("dbInformatika")("password")))
        Assert.True(ok, client.ErrorMessage)
        Assert.Equal("bearer", CStr(Reply(client)("token_type")))
        ' Token must copy access_token from the raw reply into AccessToken, which later requests
        ' use.
        Assert.Equal(CStr(Reply(client)("access_token")), client.AccessToken)
        Assert.False(String.IsNullOrEmpty(client.AccessToken))
    End Sub

    <Fact>
    Public Sub SendSendingInvoiceUbl_ReachesTheBuyerNamedInTheUbl()
        Dim number = NewNumber()
        Dim seller = LoggedIn(TestData.Seller)
        Assert.True(seller.SendSendingInvoiceUbl(SellerGuid, Invoice(number)), seller.ErrorMessage)
        Dim sent = Reply(seller)
        Assert.False(String.IsNullOrEmpty(CStr(sent("guid"))))

        Dim buyer = LoggedIn(TestData.Buyer)
        ' Setting both ends of the uniqueId range to the same value narrows the list to this one
        ' invoice, and Single fails if none or several come back. The buyer is never told the
        ' invoice's number, so finding it shows the service routed it from the UBL content.
        Assert.True(buyer.GetInvoiceList(BuyerGuid, uniqueIdFrom:=CStr(sent("uniqueId")), uniqueIdTo:=CStr(sent("uniqueId"))), buyer.ErrorMessage)
        Dim received = Reply(buyer)("invoices").Single()
        Assert.Equal(CStr(sent("guid")), CStr(received("guid")))
        Assert.Equal(number, CStr(received("invoiceNumber")))
        Assert.Equal(CStr(TestData.Seller("oib")), CStr(received("supplierOib")))
    End Sub

    <Fact>
    Public Sub GetSendingInvoiceList_FiltersBySentDateAndUniqueId()
        Dim first = SendNew(NewNumber())
        Dim second = SendNew(NewNumber())
        Dim seller = LoggedIn(TestData.Seller)
        ' The lambda calls Reply each time, so it always reflects the seller's most recent request
        ' rather than the first one.
        Dim guids = Function() Reply(seller)("sendingInvoices").Select(Function(i) CStr(i("guid"))).ToList()

        ' Positional order is company guid, date from, date to, uniqueId from, uniqueId to.
        Assert.True(seller.GetSendingInvoiceList(SellerGuid, Today, Today, first.UniqueId, second.UniqueId), seller.ErrorMessage)
        Assert.Contains(first.Guid, guids())
        Assert.Contains(second.Guid, guids())

        ' The dates are left out and only the uniqueId range filters, which leaves just the second
        ' invoice.
        Assert.True(seller.GetSendingInvoiceList(SellerGuid, uniqueIdFrom:=second.UniqueId, uniqueIdTo:=second.UniqueId), seller.ErrorMessage)
        Assert.Equal(second.Guid, Assert.Single(guids()))

        ' Nothing can be dated tomorrow, so the date range empties the list even with a uniqueId
        ' lower bound that matches both invoices.
        Dim tomorrow = DateTime.Today.AddDays(1).ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        Assert.True(seller.GetSendingInvoiceList(SellerGuid, tomorrow, tomorrow, first.UniqueId), seller.ErrorMessage)
        Assert.Empty(guids())
    End Sub

    <Fact>
    Public Sub GetSendingInvoice_ReturnsTheSentUbl()
        Dim number = NewNumber()
        Dim sent = SendNew(number)
        Dim seller = LoggedIn(TestData.Seller)
        Assert.True(seller.GetSendingInvoice(sent.Guid), seller.ErrorMessage)
        ' The stored UBL must come back byte for byte as the text that was sent.
        Assert.Equal(Invoice(number), Decode(Reply(seller)("sendingInvoiceUBL")))
    End Sub

    <Fact>
    Public Sub GetSendingInvoiceStatus_ReportsTheNewDocument()
        Dim number = NewNumber()
        Dim sent = SendNew(number)
        Dim seller = LoggedIn(TestData.Seller)
        Assert.True(seller.GetSendingInvoiceStatus(sent.Guid), seller.ErrorMessage)
        Dim status = Reply(seller)("sendingInvoiceStatus")
        Assert.Equal(number, CStr(status("invoiceNumber")))
        ' A freshly sent document reports status 1 and an empty payments array.
        Assert.Equal(1, CInt(status("status")))
        Assert.Empty(status("payments"))
    End Sub

    <Fact>
    Public Sub GetSendingInvoiceDetailVisualization_RendersTheSentDocument()
        Dim number = NewNumber()
        ' The amount 310.40 is chosen so that it can be found in the rendered text.
        Dim sent = SendNew(number, "310.40")
        Dim seller = LoggedIn(TestData.Seller)
        Assert.True(seller.GetSendingInvoiceDetailVisualization(sent.Guid), seller.ErrorMessage)
        Dim text = Decode(Reply(seller)("sendingInvoiceDetailVisualization"))
        Assert.Contains("Invoice " & number, text)
        Assert.Contains("310.40", text)
    End Sub

    <Fact>
    Public Sub GetInvoiceList_FiltersTheBuyersInvoicesByStatus()
        Dim sent = SendNew(NewNumber())
        Dim buyer = LoggedIn(TestData.Buyer)
        ' The last argument is a status filter. "1" matches the new invoice, while "4", with
        ' everything else the same, returns an empty list.
        Assert.True(buyer.GetInvoiceList(BuyerGuid, Today, Today, sent.UniqueId, sent.UniqueId, "1"), buyer.ErrorMessage)
        Assert.Equal(sent.Guid, CStr(Reply(buyer)("invoices").Single()("guid")))

        Assert.True(buyer.GetInvoiceList(BuyerGuid, Today, Today, sent.UniqueId, sent.UniqueId, "4"), buyer.ErrorMessage)
        Assert.Empty(Reply(buyer)("invoices"))
    End Sub

    <Fact>
    Public Sub GetInvoice_GivesTheBuyerTheUbl()
        Dim number = NewNumber()
        Dim sent = SendNew(number)
        Dim buyer = LoggedIn(TestData.Buyer)
        Assert.True(buyer.GetInvoice(sent.Guid), buyer.ErrorMessage)
        Assert.Equal(Invoice(number), Decode(Reply(buyer)("invoiceUBL")))
    End Sub

    <Fact>
    Public Sub SetInvoiceStatus_IsSeenInALaterRead()
        Dim sent = SendNew(NewNumber())
        Dim buyer = LoggedIn(TestData.Buyer)
        ' The buyer sets status 3, and the seller's next status read must show both the number and
        ' its name.
        Assert.True(buyer.SetInvoiceStatus(sent.Guid, 3), buyer.ErrorMessage)
        Dim status = SenderStatus(sent.Guid)
        Assert.Equal(3, CInt(status("status")))
        Assert.Equal("Prihvaćen", CStr(status("statusName")))
    End Sub

    <Fact>
    Public Sub GetInvoiceDetailVisualization_RendersTheReceivedDocument()
        Dim number = NewNumber()
        Dim sent = SendNew(number)
        Dim buyer = LoggedIn(TestData.Buyer)
        Assert.True(buyer.GetInvoiceDetailVisualization(sent.Guid), buyer.ErrorMessage)
        Dim text = Decode(Reply(buyer)("invoiceDetailVisualization"))
        Assert.Contains("Invoice " & number, text)
        Assert.Contains("Kupac: " & CStr(TestData.Buyer("oib")), text)
    End Sub

    <Fact>
    Public Sub AddPaymentForSendingInvoice_IsRecordedOnTheDocument()
        Dim sent = SendNew(NewNumber(), "80.00")
        Dim seller = LoggedIn(TestData.Seller)
        ' The payment date goes in as dd.MM.yyyy and is read back as 2026-12-03 in ISO form. A
        ' successful call must return a messageId.
        Assert.True(seller.AddPaymentForSendingInvoice(SellerGuid, sent.Guid, "03.12.2026", 80.0, 30, True), seller.ErrorMessage)
        Assert.False(String.IsNullOrEmpty(CStr(Reply(seller)("messageId"))))

        Dim status = SenderStatus(sent.Guid)
        ' After the payment the document's status becomes 5, with exactly one payment entry
        ' holding the date and amount.
        Assert.Equal(5, CInt(status("status")))
        Dim payment = status("payments").Single()
        Assert.Equal("2026-12-03", CStr(payment("paymentDate")))
        Assert.Equal(80D, CDec(payment("paymentAmount")))
    End Sub

    <Fact>
    Public Sub RejectInvoice_IsSeenBySender()
        Dim sent = SendNew(NewNumber())
        Dim buyer = LoggedIn(TestData.Buyer)
        ' Rejects with code 2 and a reason text. The seller then sees status 4 and the same reason
        ' under rejection.
        Assert.True(buyer.RejectInvoice(BuyerGuid, sent.Guid, 2, "Pogrešna cijena"), buyer.ErrorMessage)
        Assert.False(String.IsNullOrEmpty(CStr(Reply(buyer)("messageId"))))

        Dim status = SenderStatus(sent.Guid)
        Assert.Equal(4, CInt(status("status")))
        Assert.Equal("Pogrešna cijena", CStr(status("rejection")("rejectionReasonDescription")))
    End Sub

    <Fact>
    Public Sub CheckParticipant_ZeroWhenRegisteredOneWhenNot()
        Dim client = LoggedIn(TestData.Seller)
        ' CheckParticipant returns an integer code rather than a Boolean: 0 for a registered OIB
        ' and 1 for an unknown one. Neither result counts as an error, so ErrorMessage stays
        ' empty.
        Assert.Equal(0, client.CheckParticipant(CStr(TestData.Buyer("oib"))))
        Assert.Equal(1, client.CheckParticipant(UnknownOib))
        Assert.Equal("", client.ErrorMessage)
    End Sub

    ' ---- error paths ----

    <Fact>
    Public Sub Token_WrongPassword_GivesTheServiceError()
        Dim client As New DbInformatika With {.ServiceUrl = _url}
        Dim ok As Boolean = client.Token(CStr(Seller("dbInformatika")("userName")), "kriva-lozinka")
        Assert.False(ok)
        ' ErrorMessage is the "GREŠKA: " prefix followed by the service's error field, and no
        ' token is stored after a failed login.
        Assert.Equal("GREŠKA: " & CStr(Reply(client)("error")), client.ErrorMessage)
        Assert.True(String.IsNullOrEmpty(client.AccessToken))
    End Sub

    <Fact>
    Public Sub TokenNotIssuedByTheService_ItsErrorMessageReachesErrorMessage()
        ' The token was never issued by the service. The call fails, and the reply's errorMessage
        ' field is passed on with the same prefix.
        Dim client As New DbInformatika With {.ServiceUrl = _url, .AccessToken = "nije-izdan-" & Guid.NewGuid().ToString("N")}
        Assert.False(client.GetSendingInvoiceList(SellerGuid))
        Dim text = CStr(Reply(client)("errorMessage"))
        Assert.False(String.IsNullOrEmpty(text))
        Assert.Equal("GREŠKA: " & text, client.ErrorMessage)
    End Sub

    <Fact>
    Public Sub EmptyRequiredParameter_ErrorWithoutRequest()
        Dim client = LoggedIn(TestData.Seller)
        ' LoggedIn had already filled ServiceResponseRaw with the token reply. Finding it empty
        ' here shows the call clears the response and rejects the empty XML before any request is
        ' made.
        Assert.False(client.SendSendingInvoiceUbl(SellerGuid, ""))
        Assert.Equal("GREŠKA: Neispravan XML računa!", client.ErrorMessage)
        Assert.Equal("", client.ServiceResponseRaw)
    End Sub

End Class
