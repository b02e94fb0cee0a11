Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq
Imports eRacunV2
Imports Xunit

''' <summary>The Fina client against the in-process Fina stand-in; seller and buyer each sign with their own certificate.</summary>
Public Class FinaTests
    Implements IClassFixture(Of StubFixture)

    ''' <summary>
    ''' One password serves both generated PFX files and every client built by NewFina.
    ''' </summary>
    Private Const CertPassword = "fina-lozinka"
    ''' <summary>
    ''' Each party gets its own certificate, exported once for the whole class. The result is used
    ''' as CertificateFilePath, so each request signs from that file.
    ''' </summary>
    Private Shared ReadOnly SellerPfx As String = ExportPfx(NewCertificate("Demo Prodaja"), CertPassword)
    Private Shared ReadOnly BuyerPfx As String = ExportPfx(NewCertificate("Demo Nabava"), CertPassword)
    ''' <summary>
    ''' Kept so that every client gets the "fina" address from the same running service.
    ''' </summary>
    Private ReadOnly _fixture As StubFixture

    Public Sub New(fixture As StubFixture)
        _fixture = fixture
    End Sub

    Private ReadOnly Property SellerOib As String
        Get
            Return CStr(Seller("oib"))
        End Get
    End Property

    Private ReadOnly Property BuyerOib As String
        Get
            Return CStr(Buyer("oib"))
        End Get
    End Property

    Private Function NewFina(oib As String, pfx As String) As Fina
        ' CompanyID carries the party's OIB. Seller and buyer clients differ only in that OIB and
        ' in the certificate file.
        Return New Fina With {.ServiceUrl = _fixture.Url("fina"), .CertificateFilePath = pfx, .CertificatePassword = CertPassword,
                              .CompanyID = oib, .ErpId = "ERP-Test"}
    End Function

    Private Function AsSeller() As Fina
        Return NewFina(SellerOib, SellerPfx)
    End Function

    Private Function AsBuyer() As Fina
        Return NewFina(BuyerOib, BuyerPfx)
    End Function

    ''' <summary>
    ''' Eight hex characters of a new GUID keep invoice numbers distinct between tests that share
    ''' one service.
    ''' </summary>
    Private Shared Function NewNumber() As String
        Return "R-" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>The texts of every element with this local name in a reply.</summary>
    Private Shared Function Values(raw As String, localName As String) As List(Of String)
        ' Matches on local name only, so namespace prefixes in the reply make no difference.
        ' Results keep document order, and the list is empty when nothing matches.
        Return XDocument.Parse(raw).Descendants().Where(Function(e) e.Name.LocalName = localName).Select(Function(e) e.Value).ToList()
    End Function

    Private Shared Function Decoded(raw As String, envelope As String) As String
        ' Single throws unless exactly one such envelope element exists; its text is base64 of
        ' UTF-8.
        Return Encoding.UTF8.GetString(Convert.FromBase64String(Values(raw, envelope).Single()))
    End Function

    ''' <summary>Sends a new invoice from the seller to the buyer; returns its number and the service's InvoiceID.</summary>
    Private Function SendInvoice(Optional additionalBuyerID As String = "") As (Number As String, Id As String)
        Dim number = NewNumber()
        Dim seller = AsSeller()
        ' additionalBuyerID defaults to "". The returned Id is the InvoiceID the service assigned,
        ' which the other operations take.
        Assert.True(seller.SendB2BOutgoingInvoice(Invoice(number), number, BuyerOib, additionalBuyerID), seller.ErrorMessage)
        Return (number, Values(seller.ServiceResponseRaw, "InvoiceID").Single())
    End Function

    Private Shared ReadOnly Property Today As String
        Get
            ' A property, so the date is recomputed on every read.
            Return Date.Today.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        End Get
    End Property

    ' ---------------------------------------------------------------- the jobs

    <Fact>
    Public Sub Echo_ReturnsTheSameText()
        Dim seller = AsSeller()
        ' The angle brackets and ampersand check that the text survives escaping in both
        ' directions, and a success leaves ErrorMessage empty.
        Assert.True(seller.Echo("Provjera <veze> & servisa"), seller.ErrorMessage)
        Assert.Equal("", seller.ErrorMessage)
        Assert.Equal("Provjera <veze> & servisa", Values(seller.ServiceResponseRaw, "Echo").Single())
    End Sub

    <Fact>
    Public Sub EchoBuyer_ReturnsTheSameText()
        Dim buyer = AsBuyer()
        Assert.True(buyer.EchoBuyer("Kupac ovdje"), buyer.ErrorMessage)
        Assert.Equal("Kupac ovdje", Values(buyer.ServiceResponseRaw, "Echo").Single())
    End Sub

    <Fact>
    Public Sub SendB2BOutgoingInvoice_InvoiceAndCreditNote_ReachTheBuyer()
        Dim sent = SendInvoice("12345")
        Dim seller = AsSeller()
        Assert.True(seller.GetB2BOutgoingInvoice(sent.Id), seller.ErrorMessage)
        ' The additional buyer ID "12345" is read back with the "HR99:" prefix in front of it.
        Assert.Equal("HR99:12345", Values(seller.ServiceResponseRaw, "AdditionalBuyerID").Single())

        ' The same test invoice turned into a credit note goes out as a CreditNoteEnvelope.
        Dim number = NewNumber()
        ' InvoicedQuantity is replaced first. Otherwise the general "Invoice" replace would turn
        ' it into "CreditNotedQuantity". The type-code replace comes last because by then the
        ' element is already named CreditNoteTypeCode.
        Dim creditNote = Invoice(number).Replace("InvoicedQuantity", "CreditedQuantity").Replace("Invoice", "CreditNote") _
            .Replace("<cbc:CreditNoteTypeCode>380<", "<cbc:CreditNoteTypeCode>381<")
        Assert.True(seller.SendB2BOutgoingInvoice(creditNote, number, BuyerOib), seller.ErrorMessage)
        Dim buyer = AsBuyer()
        ' The buyer fetches the credit note by the InvoiceID from the second send. The reply wraps
        ' it in a CreditNoteEnvelope rather than an InvoiceEnvelope.
        Assert.True(buyer.GetB2BIncomingInvoice(Values(seller.ServiceResponseRaw, "InvoiceID").Single()), buyer.ErrorMessage)
        Dim received = XDocument.Parse(Decoded(buyer.ServiceResponseRaw, "CreditNoteEnvelope")).Root
        Assert.Equal("CreditNote", received.Name.LocalName)
        Assert.Contains(number, received.ToString())
    End Sub

    <Fact>
    Public Sub SendB2BOutgoingInvoiceReporting_StoresInvoiceWithAdditionalBuyerID()
        Dim number = NewNumber()
        Dim seller = AsSeller()
        ' The reporting variant stores the invoice with fiscal status REPORTED and the additional
        ' buyer ID "777", read back with its "HR99:" prefix.
        Assert.True(seller.SendB2BOutgoingInvoiceReporting(Invoice(number), number, BuyerOib, "777"), seller.ErrorMessage)
        Dim id = Values(seller.ServiceResponseRaw, "InvoiceID").Single()

        Assert.True(seller.GetB2BOutgoingInvoiceFiskStatus(id), seller.ErrorMessage)
        Assert.Equal("REPORTED", Values(seller.ServiceResponseRaw, "FiskStatusCode").Single())
        Assert.True(seller.GetB2BOutgoingInvoice(id), seller.ErrorMessage)
        Assert.Equal("HR99:777", Values(seller.ServiceResponseRaw, "AdditionalBuyerID").Single())
    End Sub

    <Fact>
    Public Sub GetB2BOutgoingInvoiceStatus_BySupplierNumberAndYear()
        Dim sent = SendInvoice()
        Dim seller = AsSeller()
        ' Looks the invoice up by the seller's own number plus a year string rather than by
        ' InvoiceID.
        Assert.True(seller.GetB2BOutgoingInvoiceStatus(sent.Number, "2026"), seller.ErrorMessage)
        Assert.Equal(sent.Id, Values(seller.ServiceResponseRaw, "InvoiceID").Single())
        Assert.Equal("RECEIVED", Values(seller.ServiceResponseRaw, "StatusCode").Single())
    End Sub

    <Fact>
    Public Sub GetB2BOutgoingInvoiceList_FiltersByStatusAndDateRange()
        Dim sent = SendInvoice()
        Dim seller = AsSeller()
        ' A status filter alone, then an empty status with today's dates, both find the invoice. A
        ' range entirely in 2020 must not.
        Assert.True(seller.GetB2BOutgoingInvoiceList("RECEIVED"), seller.ErrorMessage)
        Assert.Contains(sent.Id, Values(seller.ServiceResponseRaw, "InvoiceID"))
        Assert.True(seller.GetB2BOutgoingInvoiceList("", Today, Today), seller.ErrorMessage)
        Assert.Contains(sent.Id, Values(seller.ServiceResponseRaw, "InvoiceID"))
        Assert.True(seller.GetB2BOutgoingInvoiceList("", "01.01.2020", "31.12.2020"), seller.ErrorMessage)
        Assert.DoesNotContain(sent.Id, Values(seller.ServiceResponseRaw, "InvoiceID"))
    End Sub

    <Fact>
    Public Sub GetB2BIncomingInvoiceList_FiltersByStatusAndDateRange()
        Dim sent = SendInvoice()
        Dim buyer = AsBuyer()
        Assert.True(buyer.GetB2BIncomingInvoiceList("RECEIVED"), buyer.ErrorMessage)
        Assert.Contains(sent.Id, Values(buyer.ServiceResponseRaw, "InvoiceID"))
        ' A PAID filter excludes an invoice that is still RECEIVED even within today's dates. An
        ' empty status removes the status filter.
        Assert.True(buyer.GetB2BIncomingInvoiceList("PAID", Today, Today), buyer.ErrorMessage)
        Assert.DoesNotContain(sent.Id, Values(buyer.ServiceResponseRaw, "InvoiceID"))
        Assert.True(buyer.GetB2BIncomingInvoiceList("", Today, Today), buyer.ErrorMessage)
        Assert.Contains(sent.Id, Values(buyer.ServiceResponseRaw, "InvoiceID"))
    End Sub

    <Fact>
    Public Sub GetB2BOutgoingInvoice_GivesTheSellerItsDocument()
        Dim sent = SendInvoice()
        Dim seller = AsSeller()
        Assert.True(seller.GetB2BOutgoingInvoice(sent.Id), seller.ErrorMessage)
        Assert.Contains(sent.Number, Decoded(seller.ServiceResponseRaw, "InvoiceEnvelope"))
    End Sub

    <Fact>
    Public Sub GetB2BIncomingInvoice_GivesTheBuyerTheSignedDocument()
        Dim sent = SendInvoice()
        Dim buyer = AsBuyer()
        Assert.True(buyer.GetB2BIncomingInvoice(sent.Id), buyer.ErrorMessage)
        Dim document = XDocument.Parse(Decoded(buyer.ServiceResponseRaw, "InvoiceEnvelope"))
        Assert.Contains(sent.Number, document.ToString())
        ' The buyer's copy carries exactly one XML-DSig Signature element.
        Assert.Single(document.Descendants(XName.Get("Signature", "http://www.w3.org/2000/09/xmldsig#")))
    End Sub

    <Fact>
    Public Sub ChangeB2BIncomingInvoiceStatus_SellerSeesTheBuyersStatus()
        Dim sent = SendInvoice()
        Dim buyer = AsBuyer()
        ' The arguments are the InvoiceID, the new status, a code and a note. The seller sees the
        ' status and the note through the number-and-year lookup.
        Assert.True(buyer.ChangeB2BIncomingInvoiceStatus(sent.Id, "ACCEPTED", "R1", "Prihvaćeno"), buyer.ErrorMessage)
        Dim seller = AsSeller()
        Assert.True(seller.GetB2BOutgoingInvoiceStatus(sent.Number, "2026"), seller.ErrorMessage)
        Assert.Equal("ACCEPTED", Values(seller.ServiceResponseRaw, "StatusCode").Single())
        Assert.Equal("Prihvaćeno", Values(seller.ServiceResponseRaw, "Note").Single())
    End Sub

    <Fact>
    Public Sub ChangeB2BOutgoingInvoiceStatus_ByInvoiceIDAndBySupplierNumber()
        Dim seller = AsSeller()
        Dim first = SendInvoice()
        ' The document is identified either by InvoiceID or by supplier number plus year, and the
        ' unused identifiers are passed as "". A date given as 05.12.2026 is reported as
        ' 2026-12-05.
        Assert.True(seller.ChangeB2BOutgoingInvoiceStatus(first.Id, "", "", "PAID", "05.12.2026", 125.0, "30"), seller.ErrorMessage)
        Assert.True(seller.GetB2BOutgoingInvoiceStatus(first.Number, "2026"), seller.ErrorMessage)
        Assert.Equal("PAID", Values(seller.ServiceResponseRaw, "StatusCode").Single())
        Assert.Equal("2026-12-05", Values(seller.ServiceResponseRaw, "PayedDate").Single())

        Dim second = SendInvoice()
        ' Here the number and year identify the invoice. The amount 50.5 is reported with two
        ' decimals as "50.50".
        Assert.True(seller.ChangeB2BOutgoingInvoiceStatus("", second.Number, "2026", "PARTIALLY_PAID", "06.12.2026", 50.5, "58"), seller.ErrorMessage)
        Assert.True(seller.GetB2BOutgoingInvoiceStatus(second.Number, "2026"), seller.ErrorMessage)
        Assert.Equal("PARTIALLY_PAID", Values(seller.ServiceResponseRaw, "StatusCode").Single())
        Assert.Equal("50.50", Values(seller.ServiceResponseRaw, "PayedAmount").Single())
    End Sub

    <Fact>
    Public Sub GetB2BIncomingInvoiceFiskStatus_ShowsTheBuyersStatusChange()
        Dim sent = SendInvoice()
        Dim buyer = AsBuyer()
        Assert.True(buyer.ChangeB2BIncomingInvoiceStatus(sent.Id, "REJECTED", "N"), buyer.ErrorMessage)
        Assert.True(buyer.GetB2BIncomingInvoiceFiskStatus(sent.Id), buyer.ErrorMessage)
        Assert.Equal("FISCALIZED", Values(buyer.ServiceResponseRaw, "FiskStatusCode").Single())
        ' Assert.Equal compares the array with the list in order, so the events must be SENT
        ' followed by BUYER_STATUS. The fiscal status after the buyer's change is FISCALIZED.
        Assert.Equal({"SENT", "BUYER_STATUS"}, Values(buyer.ServiceResponseRaw, "EventType"))
    End Sub

    <Fact>
    Public Sub GetB2BOutgoingInvoiceFiskStatus_ShowsThePayment()
        Dim sent = SendInvoice()
        Dim seller = AsSeller()
        Assert.True(seller.ChangeB2BOutgoingInvoiceStatus(sent.Id, "", "", "PAID", "05.12.2026", 125.0, "30"), seller.ErrorMessage)
        Assert.True(seller.GetB2BOutgoingInvoiceFiskStatus(sent.Id), seller.ErrorMessage)
        ' The payment adds a PAYMENT event after SENT, and 125.0 is reported as "125.00".
        Assert.Equal({"SENT", "PAYMENT"}, Values(seller.ServiceResponseRaw, "EventType"))
        Assert.Equal("125.00", Values(seller.ServiceResponseRaw, "PayedAmount").Single())
    End Sub

    <Fact>
    Public Sub GetReceiverList_ZeroForRegisteredOneForUnknown()
        Dim seller = AsSeller()
        ' GetReceiverList returns a code rather than a Boolean: 0 for a registered OIB, whose
        ' ParticipantID is the OIB prefixed with "9934:", and 1 for an unknown one. Neither result
        ' sets ErrorMessage.
        Assert.Equal(0, seller.GetReceiverList(BuyerOib))
        Assert.Equal("9934:" & BuyerOib, Values(seller.ServiceResponseRaw, "ParticipantID").Single())
        Assert.Equal(1, seller.GetReceiverList(UnknownOib))
        Assert.Equal("", seller.ErrorMessage)
    End Sub

    ' ---------------------------------------------------------------- error paths

    <Fact>
    Public Sub MissingSettingOrParameter_ErrorMessageWithoutRequest()
        ' With no URL set, the call fails before sending, and ServiceResponseRaw stays empty.
        Dim noUrl = AsSeller()
        noUrl.ServiceUrl = ""
        Assert.False(noUrl.Echo("x"))
        Assert.Equal("GREŠKA: Neispravan URL!", noUrl.ErrorMessage)
        Assert.Equal("", noUrl.ServiceResponseRaw)

        Dim seller = AsSeller()
        Assert.False(seller.GetB2BOutgoingInvoiceStatus("", "2026"))
        Assert.Equal("GREŠKA: Nije naveden supplierInvoiceID računa!", seller.ErrorMessage)
        ' Invalid input to GetReceiverList returns 2, the same code as a communication failure.
        Assert.Equal(2, seller.GetReceiverList(""))
        Assert.Equal("GREŠKA: Neispravan parametar OIB!", seller.ErrorMessage)
        Assert.Equal("", seller.ServiceResponseRaw)
    End Sub

    <Fact>
    Public Sub WrongCertificatePassword_CertificateError()
        Dim seller = AsSeller()
        ' A wrong password is caught when the certificate is loaded, before any request, so no
        ' response is recorded.
        seller.CertificatePassword = "kriva-lozinka"
        Assert.False(seller.Echo("x"))
        Assert.Equal("GREŠKA: Certifikat nije moguće učitati!", seller.ErrorMessage)
        Assert.Equal("", seller.ServiceResponseRaw)
    End Sub

    <Fact>
    Public Sub SendToUnregisteredBuyer_StandInTextReachesErrorMessage()
        Dim number = NewNumber()
        Dim seller = AsSeller()
        ' The unknown OIB appears both in the UBL and as the buyer parameter. ErrorMessage starts
        ' with the prefix and the service's own text.
        Assert.False(seller.SendB2BOutgoingInvoice(Invoice(number, buyerOib:=UnknownOib), number, UnknownOib))
        Assert.StartsWith("GREŠKA: Primatelj '9934:" & UnknownOib & "' nije registriran", seller.ErrorMessage)
        ' The list for today must not contain the number, so a refused send leaves no stored
        ' invoice.
        Assert.True(seller.GetB2BOutgoingInvoiceList("", Today, Today), seller.ErrorMessage)
        Assert.DoesNotContain(number, Values(seller.ServiceResponseRaw, "SupplierInvoiceID"))
    End Sub

    <Fact>
    Public Sub ServiceNotAnswering_GetReceiverListGivesTwo()
        ' Port 0 lets the system choose a free port. Stopping the listener right away gives a port
        ' with nothing listening on it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim closedPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim seller = AsSeller()
        seller.ServiceUrl = "http://127.0.0.1:" & closedPort & "/fina/"
        ' The refused connection makes GetReceiverList return 2 with the generic communication
        ' message.
        Assert.Equal(2, seller.GetReceiverList(BuyerOib))
        Assert.Equal("GREŠKA: Došlo je do greške u komunikaciji!", seller.ErrorMessage)
    End Sub

    <Fact>
    Public Sub LogDirPath_ReceivesTheSignedInvoice()
        Dim number = NewNumber()
        Dim seller = AsSeller()
        ' A fresh directory ensures the file read below comes from this send. It must hold the
        ' invoice number and a SignatureValue, so the logged copy is the signed document.
        seller.LogDirPath = NewTempDir()
        Assert.True(seller.SendB2BOutgoingInvoice(Invoice(number), number, BuyerOib), seller.ErrorMessage)
        Dim logged = File.ReadAllText(Path.Combine(seller.LogDirPath, "eRacun_signed.xml"))
        Assert.Contains(number, logged)
        Assert.Contains("SignatureValue", logged)
    End Sub

End Class
