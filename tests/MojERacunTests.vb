Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>MojERacun against the in-process moj-eRačun stand-in, called the way an ERP program calls it.</summary>
Public Class MojERacunTests
    Implements IClassFixture(Of StubFixture)

    ''' <summary>
    ''' xUnit hands every test in this class the same fixture, so all tests share one running server
    ''' and see each other's documents. That is why each test makes its own invoice number and
    ''' filters by it.
    ''' </summary>
    Private ReadOnly _fixture As StubFixture

    Public Sub New(fixture As StubFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' Builds a client from the company's "mojERacun" JSON block. userName goes through CInt, so a
    ''' non-numeric value in the data throws here, before any request is made.
    ''' </summary>
    Private Function Client(company As JObject) As MojERacun
        Dim account = company("mojERacun")
        Return New MojERacun With {.ServiceUrl = _fixture.Url("mojeracun"), .UserName = CInt(account("userName")),
            .Password = CStr(account("password")), .CompanyId = CStr(account("companyId")), .SoftwareId = CStr(account("softwareId"))}
    End Function

    ''' <summary>
    ''' "R-" plus the first 8 hex digits of a new GUID, e.g. "R-3f9a1c07". Queries filtered by
    ''' number then match only this test's document.
    ''' </summary>
    Private Shared Function NewNumber() As String
        Return "R-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Computed once per class, in dd.MM.yyyy with the invariant culture. That is the form the
    ''' client's date parameters accept; the BadDate test shows that ISO dates are refused.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)

    ''' <summary>The seller sends a new invoice to the buyer; returns its ElectronicId.</summary>
    Private Function SendInvoice(number As String) As String
        Dim seller = Client(TestData.Seller)
        ' Send reports success as the string "True", not a Boolean.
        Assert.Equal("True", seller.Send(Invoice(number)))
        ' ElectronicId is read from the raw JSON reply of this call. It must be taken before the
        ' next call on the same client replaces ServiceResponseRaw.
        Return CStr(JObject.Parse(seller.ServiceResponseRaw)("ElectronicId"))
    End Function

    Private Shared Function Only(raw As String) As JObject
        ' Assert.Single fails the test when the array holds zero or several entries. The cast
        ' fails if the one entry is not an object.
        Return CType(Assert.Single(JArray.Parse(raw)), JObject)
    End Function

    <Fact>
    Public Sub TestDotNet_Greets()
        ' Needs no URL or credentials; the expected reply is "Hello " followed by the argument.
        Assert.Equal("Hello ERP", New MojERacun().TestDotNet("ERP"))
    End Sub

    <Fact>
    Public Sub Ping_True()
        ' Ping works with only ServiceUrl set and no account.
        Dim client As New MojERacun With {.ServiceUrl = _fixture.Url("mojeracun")}
        Assert.Equal("True", client.Ping())
        Assert.Equal("ok", CStr(JObject.Parse(client.ServiceResponseRaw)("Status")))
    End Sub

    <Fact>
    Public Sub Send_QueryOutbox_QueryInbox_Receive()
        Dim number = NewNumber()
        Dim seller = Client(TestData.Seller), buyer = Client(TestData.Buyer)
        Assert.Equal("True", seller.Send(Invoice(number)))
        Dim id = CStr(JObject.Parse(seller.ServiceResponseRaw)("ElectronicId"))

        ' The invoice template's default issue date is 2026-12-01, so invoiceYear is "2026". The
        ' date range is just today, the day the invoice was sent.
        Assert.Equal("True", seller.QueryOutbox(invoiceYear:="2026", invoiceNumber:=number, dateFrom:=Today, dateTo:=Today))
        Assert.Equal(id, CStr(Only(seller.ServiceResponseRaw)("ElectronicId")))

        ' "Undelivered" is the status filter. The buyer sees the new document there until it calls
        ' Receive.
        Assert.Equal("True", buyer.QueryInbox("Undelivered", id))
        Assert.Equal(number, CStr(Only(buyer.ServiceResponseRaw)("DocumentNr")))

        Assert.Equal("True", buyer.Receive(id))
        ' Receive leaves the UBL XML itself in ServiceResponseRaw, not JSON.
        Assert.Contains("<cbc:ID>" & number & "</cbc:ID>", buyer.ServiceResponseRaw)
        ' Received: no longer undelivered, now status 40.
        Assert.Equal("True", buyer.QueryInbox("Undelivered", id))
        ' An empty result still returns "True"; the reply is an empty array.
        Assert.Empty(JArray.Parse(buyer.ServiceResponseRaw))
        Assert.Equal("True", buyer.QueryInbox(electronicId:=id, statusId:="40"))
        Assert.Single(JArray.Parse(buyer.ServiceResponseRaw))
    End Sub

    <Fact>
    Public Sub UpdateDokumentProcessStatus_ShowsInProcessStatusInboxAndOutbox()
        Dim id = SendInvoice(NewNumber())
        Dim seller = Client(TestData.Seller), buyer = Client(TestData.Buyer)
        ' Sets process status "1" with a reason. The reply uses camelCase "dokumentProcessStatus",
        ' while the list queries below use "DokumentProcessStatus", and JObject lookups are
        ' case-sensitive.
        Assert.Equal("True", buyer.UpdateDokumentProcessStatus(id, "1", "Pogrešna cijena"))
        Assert.Equal(1, CInt(JObject.Parse(buyer.ServiceResponseRaw)("dokumentProcessStatus")))

        Assert.Equal("True", buyer.QueryDocumentProcessStatusInbox(electronicId:=id, statusId:="1"))
        Assert.Equal(1, CInt(Only(buyer.ServiceResponseRaw)("DokumentProcessStatus")))

        ' dateFrom is today, the day the status was set, not the invoice's 2026-12-01 issue date.
        Assert.Equal("True", seller.QueryDocumentProcessStatusOutbox(electronicId:=id, dateFrom:=Today, byUpdateDate:=True))
        Assert.Equal("Pogrešna cijena", CStr(Only(seller.ServiceResponseRaw)("RejectReason")))
    End Sub

    <Fact>
    Public Sub NotifyImport_MarksTheReceivedDocumentImported()
        Dim id = SendInvoice(NewNumber())
        Dim buyer = Client(TestData.Buyer)
        Assert.Equal("True", buyer.NotifyImport(id))
        Assert.Equal("True", buyer.QueryInbox(electronicId:=id))
        ' Imported is only checked to be non-null, so any value the service writes passes.
        Assert.NotEqual(JTokenType.Null, Only(buyer.ServiceResponseRaw)("Imported").Type)
    End Sub

    <Fact>
    Public Sub MarkPaid_Reject_ListedInStatusOutboxAndStatusInbox()
        Dim id = SendInvoice(NewNumber())
        Dim seller = Client(TestData.Seller), buyer = Client(TestData.Buyer)
        ' Takes a dd.MM.yyyy date, a Double amount and the code "T". This reply's key is camelCase
        ' "electronicId", unlike Send's "ElectronicId".
        Assert.Equal("True", seller.MarkPaid(id, "15.12.2026", 125.0, "T"))
        Assert.Equal(id, CStr(JObject.Parse(seller.ServiceResponseRaw)("electronicId")))
        Assert.Equal("True", buyer.Reject(id, "16.12.2026", "N", "Roba nije isporučena"))
        Assert.Equal("REJECTION", CStr(JObject.Parse(buyer.ServiceResponseRaw)("messageType")))

        Assert.Equal("True", seller.StatusOutbox(electronicId:=id))
        ' Assert.Equal compares the sequences element by element, so PAYMENT must come before
        ' REJECTION, in the order the two messages were made.
        Assert.Equal({"PAYMENT", "REJECTION"}, JArray.Parse(seller.ServiceResponseRaw).Select(Function(e) CStr(e("messageType"))))
        Assert.Equal("True", buyer.StatusInbox("REJECTION", "16.12.2026", "16.12.2026", id, "ACCEPTED"))
        ' Sent as "16.12.2026", the date comes back in ISO form.
        Assert.Equal("2026-12-16", CStr(Only(buyer.ServiceResponseRaw)("date")))
    End Sub

    <Fact>
    Public Sub MarkPaidWithoutElectronicID_ReturnsTheRecordWithIsoDates()
        Dim mark = NewNumber()
        Dim seller = Client(TestData.Seller)
        ' Unlike MarkPaid, the amount here is a string, "125.00", and all dates are dd.MM.yyyy
        ' strings.
        Assert.Equal("True", seller.MarkPaidWithoutElectronicID("10.12.2026", mark, "01.12.2026", CStr(TestData.Seller("oib")),
                                                                CStr(TestData.Buyer("oib")), "15.12.2026", "125.00", "T"))
        ' encodedXml is Base64 of UTF-8 XML. Decoding it shows each input date rewritten as
        ' yyyy-MM-dd, e.g. 10.12.2026 → 2026-12-10.
        Dim record = Encoding.UTF8.GetString(Convert.FromBase64String(CStr(JObject.Parse(seller.ServiceResponseRaw)("encodedXml"))))
        Assert.Contains("<DateOfFiscalization>2026-12-10</DateOfFiscalization>", record)
        Assert.Contains("<InternalMark>" & mark & "</InternalMark>", record)
        Assert.Contains("<PaymentDate>2026-12-15</PaymentDate>", record)
    End Sub

    <Fact>
    Public Sub RejectWithoutElectronicID_ReturnsTheRecordWithIsoDates()
        Dim mark = NewNumber()
        Dim buyer = Client(TestData.Buyer)
        Assert.Equal("True", buyer.RejectWithoutElectronicID("10.12.2026", mark, "01.12.2026", CStr(TestData.Seller("oib")),
                                                             CStr(TestData.Buyer("oib")), "17.12.2026", "N", "Status računa nepoznat"))
        Dim record = Encoding.UTF8.GetString(Convert.FromBase64String(CStr(JObject.Parse(buyer.ServiceResponseRaw)("encodedXml"))))
        Assert.Contains("<DateOfFiscalization>2026-12-10</DateOfFiscalization>", record)
        Assert.Contains("<RejectionDate>2026-12-17</RejectionDate>", record)
        Assert.Contains("<RejectionReasonDescription>Status računa nepoznat</RejectionReasonDescription>", record)
    End Sub

    <Fact>
    Public Sub EReporting_RecordsTheReportedInvoice()
        Dim number = NewNumber()
        Dim seller = Client(TestData.Seller)
        ' The reported invoice is found under message type "EREPORTING", and this reply uses
        ' lowercase "documentNr".
        Assert.Equal("True", seller.eReporting(Invoice(number)))
        Dim id = CStr(JObject.Parse(seller.ServiceResponseRaw)("ElectronicId"))
        Assert.Equal("True", seller.StatusOutbox("EREPORTING", electronicId:=id))
        Assert.Equal(number, CStr(Only(seller.ServiceResponseRaw)("documentNr")))
    End Sub

    <Fact>
    Public Sub Check_RegisteredIs0_UnknownIs2WithTheServiceMessage()
        Dim seller = Client(TestData.Seller)
        ' Check returns an Integer: 0 for a registered subject, 2 for an unknown one. The scheme
        ' code "9934" reappears before the OIB in the message.
        Assert.Equal(0, seller.Check("9934", CStr(TestData.Buyer("oib"))))
        ' A successful Check leaves ErrorMessage empty, so a message from an earlier failure does
        ' not linger.
        Assert.Equal("", seller.ErrorMessage)
        Assert.Equal(2, seller.Check("9934", UnknownOib))
        Assert.Equal("GREŠKA: Subjekt 9934:" & UnknownOib & " nije registriran u sustavu.", seller.ErrorMessage)
    End Sub

    <Fact>
    Public Sub WrongPassword_TheServiceTextReachesErrorMessage()
        Dim seller = Client(TestData.Seller)
        ' The same wrong password is reported by two endpoint families in different ways, yet all
        ' three calls end with the same ErrorMessage text.
        seller.Password = "kriva-lozinka"
        ' apis/v2: HTTP 200 with Messages.
        Assert.Equal("False", seller.Send(Invoice(NewNumber())))
        Assert.Equal("GREŠKA: Neispravno korisničko ime ili lozinka.", seller.ErrorMessage)
        Assert.Equal("False", seller.QueryInbox())
        Assert.Equal("GREŠKA: Neispravno korisničko ime ili lozinka.", seller.ErrorMessage)
        ' api/fiscalization: HTTP 401 with message.
        Assert.Equal("False", seller.StatusOutbox())
        Assert.Equal("GREŠKA: Neispravno korisničko ime ili lozinka.", seller.ErrorMessage)
        ' The raw reply is kept even when the call fails, including the "message" key of the 401
        ' body.
        Assert.Contains("""message""", seller.ServiceResponseRaw)
    End Sub

    <Fact>
    Public Sub EmptyRequiredParameter_ErrorMessageAndNoRequest()
        Dim dir = NewTempDir()
        Dim buyer = Client(TestData.Buyer)
        ' Logging lets the test read requestMessage.txt. ReadAllText needs that file, so the
        ' client writes it even when it stops before sending.
        buyer.LogDirPath = dir
        Assert.Equal("False", buyer.Receive(""))
        Assert.Equal("GREŠKA: Neispravan ElectronicId računa!", buyer.ErrorMessage)
        Assert.Equal("", buyer.ServiceResponseRaw)
        ' The empty id is rejected before any receive request is built or logged.
        Assert.DoesNotContain("apis/v2/receive", File.ReadAllText(Path.Combine(dir, "requestMessage.txt")))
    End Sub

    <Fact>
    Public Sub BadDate_CommunicationErrorAndNoRequest()
        Dim id = SendInvoice(NewNumber())
        Dim seller = Client(TestData.Seller)
        ' MarkPaid expects dd.MM.yyyy, so the ISO date fails locally with the generic
        ' communication error. The empty outbox check below confirms that no payment reached the
        ' service.
        Assert.Equal("False", seller.MarkPaid(id, "2026-12-15", 125.0, "T"))
        Assert.Equal("GREŠKA: Došlo je do greške u komunikaciji!", seller.ErrorMessage)
        Assert.Equal("", seller.ServiceResponseRaw)
        Assert.Equal("True", seller.StatusOutbox(electronicId:=id))
        Assert.Empty(JArray.Parse(seller.ServiceResponseRaw))
    End Sub

    <Fact>
    Public Sub LogDirPath_WritesLogRequestWithMaskedPasswordAndResponse()
        ' A fresh folder per test keeps the three log files apart from other tests' output.
        Dim dir = NewTempDir()
        Dim seller = Client(TestData.Seller)
        seller.LogDirPath = dir
        Dim number = NewNumber()
        Assert.Equal("True", seller.Send(Invoice(number)))

        Assert.Contains("*** Send", File.ReadAllText(Path.Combine(dir, "eRacunLog.txt")))
        Dim request = File.ReadAllText(Path.Combine(dir, "requestMessage.txt"))
        Assert.Contains("apis/v2/send", request)
        ' In the logged request the password is masked as "***", and the real value must not
        ' appear anywhere in it.
        Assert.Contains("""Password"": ""***""", request)
        Assert.DoesNotContain(CStr(TestData.Seller("mojERacun")("password")), request)
        ' The response log holds compact JSON with no space after the colon, while the request log
        ' is indented.
        Assert.Contains("""DocumentNr"":""" & number & """", File.ReadAllText(Path.Combine(dir, "responseMessage.txt")))
    End Sub

End Class
