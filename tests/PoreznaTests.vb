Imports System.IO
Imports eRacunV2
Imports Xunit

''' <summary>
''' Porezna against its in-process stand-in: the library stamps, signs and posts the sample
''' requests of data/porezna/ (each with its own document number); the stand-in verifies the
''' signature, records the request and echoes the recorded document number in its reply.
''' </summary>
Public Class PoreznaTests
    Implements IClassFixture(Of StubFixture)

    Private Const Password As String = "Porezna-test-1"
    Private Shared ReadOnly PfxPath As String = ExportPfx(NewCertificate("Porezna Test"), Password)
    Private ReadOnly _fixture As StubFixture

    Public Sub New(fixture As StubFixture)
        _fixture = fixture
    End Sub

    Private Function NewClient() As Porezna
        Return New Porezna With {.ServiceUrl = _fixture.Url("porezna"), .CertificateFilePath = PfxPath, .CertificatePassword = Password}
    End Function

    ''' <summary>The sample request data/porezna/&lt;name&gt;.xml with its document number R-1001 replaced by a new one.</summary>
    Private Shared Function Sample(name As String, ByRef number As String) As String
        number = "R-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Return File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "data", "porezna", name & ".xml")).Replace("R-1001", number)
    End Function

    ''' <summary>Sends one new sample request and checks the stand-in accepted and recorded it.</summary>
    Private Sub AssertAccepted(name As String, prefix As String, send As Func(Of Porezna, String, Boolean))
        Dim number As String = Nothing
        Dim xml = Sample(name, number)
        Dim client = NewClient()
        Assert.True(send(client, xml), client.ErrorMessage)
        Assert.Equal("", client.ErrorMessage)
        Assert.Contains("<" & prefix & ":prihvacenZahtjev>true<", client.ServiceResponseRaw)
        Assert.Contains("<" & prefix & ":brojDokumenta>" & number & "<", client.ServiceResponseRaw)
    End Sub

    <Fact>
    Public Sub EvidentirajERacun_Accepted()
        AssertAccepted("EvidentirajERacun", "fis", Function(c, x) c.EvidentirajERacun(x))
    End Sub

    <Fact>
    Public Sub EvidentirajNaplatu_Accepted()
        AssertAccepted("EvidentirajNaplatu", "eizv", Function(c, x) c.EvidentirajNaplatu(x))
    End Sub

    <Fact>
    Public Sub EvidentirajOdbijanje_Accepted()
        AssertAccepted("EvidentirajOdbijanje", "eizv", Function(c, x) c.EvidentirajOdbijanje(x))
    End Sub

    <Fact>
    Public Sub EvidentirajIsporukuZaKojuNijeIzdanERacun_Accepted()
        AssertAccepted("EvidentirajIsporukuZaKojuNijeIzdanERacun", "eizv", Function(c, x) c.EvidentirajIsporukuZaKojuNijeIzdanERacun(x))
    End Sub

    <Fact>
    Public Sub SameRequestTwice_SecondIsRefusedWithTheServiceError()
        Dim number As String = Nothing
        Dim xml = Sample("EvidentirajNaplatu", number)
        Dim client = NewClient()
        Assert.True(client.EvidentirajNaplatu(xml), client.ErrorMessage)

        ' Stamped with a new send time and signed again, the content is still the same.
        Assert.False(client.EvidentirajNaplatu(xml))
        Assert.Equal("GREŠKA: S003 Isti zahtjev je već zaprimljen.", client.ErrorMessage)
        Assert.Contains("<eizv:prihvacenZahtjev>false<", client.ServiceResponseRaw)
    End Sub

    <Fact>
    Public Sub MissingUrlOrWrongPassword_SendsNothing()
        Dim number As String = Nothing
        Dim xml = Sample("EvidentirajERacun", number)

        Dim client = NewClient()
        client.ServiceUrl = ""
        Assert.False(client.EvidentirajERacun(xml))
        Assert.Equal("GREŠKA: Neispravan URL!", client.ErrorMessage)

        client = NewClient()
        client.CertificatePassword = "wrong"
        Assert.False(client.EvidentirajERacun(xml))
        Assert.Equal("GREŠKA: Certifikat nije moguće učitati!", client.ErrorMessage)
        Assert.Equal("", client.ServiceResponseRaw)

        ' Neither reached the service: the same request is still new to it.
        client = NewClient()
        Assert.True(client.EvidentirajERacun(xml), client.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ErrorReplyThatIsNotXml_ReturnsFalseWithTheCommunicationError()
        Dim jobs As New Dictionary(Of String, Func(Of Porezna, String, Boolean)) From {
            {"EvidentirajERacun", Function(c, x) c.EvidentirajERacun(x)},
            {"EvidentirajNaplatu", Function(c, x) c.EvidentirajNaplatu(x)},
            {"EvidentirajOdbijanje", Function(c, x) c.EvidentirajOdbijanje(x)},
            {"EvidentirajIsporukuZaKojuNijeIzdanERacun", Function(c, x) c.EvidentirajIsporukuZaKojuNijeIzdanERacun(x)}}
        For Each job In jobs
            ' A wrong service path: the server answers 404 with a plain-text page.
            Dim number As String = Nothing
            Dim client = NewClient()
            client.ServiceUrl = _fixture.Server.BaseUrl & "nepostoji/"
            Assert.False(job.Value(client, Sample(job.Key, number)))
            Assert.Equal("GREŠKA: Došlo je do greške u komunikaciji!", client.ErrorMessage)
            Assert.Equal("unknown service nepostoji", client.ServiceResponseRaw)
        Next
    End Sub

End Class
