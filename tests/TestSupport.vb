Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports eRacunStubs

''' <summary>The stand-ins, started in-process on a free port; one instance per test class.</summary>
Public Class StubFixture
    Implements IDisposable

    Public ReadOnly Server As StubServer

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = New StubServer(port)
        Server.Start()
    End Sub

    ''' <summary>The ServiceUrl a caller sets for one service, e.g. Url("pondi").</summary>
    Public Function Url(service As String) As String
        Return Server.BaseUrl & service & "/"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

Public Module TestData
    ''' <summary>The first demo company of stubs/participants.json sells, the second buys.</summary>
    Public ReadOnly Property Seller As Newtonsoft.Json.Linq.JObject
        Get
            Return Participants.Companies(0)
        End Get
    End Property

    Public ReadOnly Property Buyer As Newtonsoft.Json.Linq.JObject
        Get
            Return Participants.Companies(1)
        End Get
    End Property

    Public Const UnknownOib As String = "33333333333"

    ''' <summary>data/invoice.xml filled in: a small UBL invoice from supplier to buyer.</summary>
    Public Function Invoice(number As String, Optional supplierOib As String = Nothing, Optional buyerOib As String = Nothing,
                            Optional issueDate As String = "2026-12-01", Optional amount As String = "125.00") As String
        Return File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "data", "invoice.xml")) _
            .Replace("{NUMBER}", number).Replace("{DATE}", issueDate).Replace("{AMOUNT}", amount) _
            .Replace("{SUPPLIER}", If(supplierOib, CStr(Seller("oib")))).Replace("{BUYER}", If(buyerOib, CStr(Buyer("oib"))))
    End Function

    ''' <summary>A new temporary folder, e.g. for LogDirPath.</summary>
    Public Function NewTempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "eRacunV2-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A self-signed RSA certificate with its key, made for the test.</summary>
    Public Function NewCertificate(commonName As String) As X509Certificate2
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=" & commonName, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Return request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1))
        End Using
    End Function

    ''' <summary>The certificate exported as a password-protected PFX in a temporary folder; returns its path.</summary>
    Public Function ExportPfx(certificate As X509Certificate2, password As String) As String
        Dim file = Path.Combine(NewTempDir(), "cert.pfx")
        IO.File.WriteAllBytes(file, certificate.Export(X509ContentType.Pfx, password))
        Return file
    End Function
End Module
