' Stand-in for the tax authority's fiscalization / e-reporting SOAP service (Porezna), not the
' real service. One address: the client posts the whole signed SOAP request to ServiceUrl, and
' the operation is the local name of the element that carries the enveloped signature.
' It verifies that signature with the certificate in KeyInfo/X509Data, records the request in
' memory and answers prihvacenZahtjev (prefix fis for EvidentirajERacun, eizv for the other
' three, the prefixes the client looks up), or false with greska/sifra/opis when it refuses.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.Linq

Public Class PoreznaStub
    Private Const EfisNs As String = "http://www.porezna-uprava.gov.hr/fin/2024/types/eFiskalizacija"
    Private Const EizNs As String = "http://www.porezna-uprava.gov.hr/fin/2024/types/eIzvjestavanje"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"

    ''' <summary>The signed request elements the service knows, with the namespace of each.</summary>
    Private Shared ReadOnly Operations As New Dictionary(Of String, String) From {
        {"EvidentirajERacunZahtjev", EfisNs},
        {"EvidentirajNaplatuZahtjev", EizNs},
        {"EvidentirajOdbijanjeZahtjev", EizNs},
        {"EvidentirajIsporukuZaKojuNijeIzdanERacunZahtjev", EizNs}}

    ''' <summary>One accepted request.</summary>
    Private Class Zapis
        Public Property Operation As String
        Public Property SentAt As String
        Public Property DocumentNumber As String
        Public Property Xml As String
    End Class

    ''' <summary>Accepted requests, keyed by operation and content without send time and signature.</summary>
    Private ReadOnly _recorded As New Dictionary(Of String, Zapis)

    Public Function Handle(request As StubRequest) As StubResponse
        If request.Method <> "POST" Then Return Fault("Očekuje se POST sa SOAP zahtjevom.")
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        Try
            doc.LoadXml(request.BodyText)
        Catch ex As XmlException
            Return Fault("Zahtjev nije ispravan XML: " & ex.Message)
        End Try

        Dim zahtjev = FindRequestElement(doc)
        If zahtjev Is Nothing Then Return Fault("Nepoznata operacija: nema elementa " & String.Join(", ", Operations.Keys) & ".")

        If Not SignatureVerifies(doc, zahtjev) Then
            Return Reply(zahtjev, Nothing, "S001", "Potpis zahtjeva nije ispravan.")
        End If

        Dim sentAt = zahtjev.GetElementsByTagName("datumVrijemeSlanja", zahtjev.NamespaceURI).Item(0)
        If sentAt Is Nothing OrElse String.IsNullOrWhiteSpace(sentAt.InnerText) Then
            Return Reply(zahtjev, Nothing, "S002", "Nedostaje datumVrijemeSlanja.")
        End If

        Dim number = zahtjev.GetElementsByTagName("brojDokumenta", zahtjev.NamespaceURI).Item(0)?.InnerText
        Dim key = ContentKey(zahtjev)
        If _recorded.ContainsKey(key) Then
            Return Reply(zahtjev, number, "S003", "Isti zahtjev je već zaprimljen.")
        End If

        _recorded(key) = New Zapis With {.Operation = zahtjev.LocalName, .SentAt = sentAt.InnerText.Trim(),
                                         .DocumentNumber = number, .Xml = zahtjev.OuterXml}
        Return Reply(zahtjev, number, Nothing, Nothing)
    End Function

    ''' <summary>The first element named like a known operation in its namespace, or Nothing.</summary>
    Private Shared Function FindRequestElement(doc As XmlDocument) As XmlElement
        For Each element As XmlElement In doc.GetElementsByTagName("*")
            If Operations.ContainsKey(element.LocalName) AndAlso Operations(element.LocalName) = element.NamespaceURI Then Return element
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The enveloped ds:Signature inside the request element must reference that element by its id
    ''' and verify with the certificate it carries in KeyInfo/X509Data (self-signed is fine here:
    ''' only the signature is checked, not the certificate chain).
    ''' </summary>
    Private Shared Function SignatureVerifies(doc As XmlDocument, zahtjev As XmlElement) As Boolean
        Dim signature = zahtjev.ChildNodes.OfType(Of XmlElement)().LastOrDefault(
            Function(e) e.LocalName = "Signature" AndAlso e.NamespaceURI = SignedXml.XmlDsigNamespaceUrl)
        If signature Is Nothing Then Return False
        Try
            Dim signed As New IdSignedXml(doc)
            signed.LoadXml(signature)
            Dim certificate = signed.KeyInfo.OfType(Of KeyInfoX509Data)() _
                .SelectMany(Function(d) d.Certificates.Cast(Of X509Certificate2)()).FirstOrDefault()
            If certificate Is Nothing Then Return False
            Dim coversRequest = signed.SignedInfo.References.Cast(Of Reference)().Any(
                Function(r) r.Uri IsNot Nothing AndAlso r.Uri.StartsWith("#") AndAlso signed.GetIdElement(doc, r.Uri.Substring(1)) Is zahtjev)
            Return coversRequest AndAlso signed.CheckSignature(certificate, True)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>What makes two requests the same: the request element without its send time and signature.</summary>
    Private Shared Function ContentKey(zahtjev As XmlElement) As String
        Dim copy = CType(zahtjev.CloneNode(True), XmlElement)
        For Each signature In copy.ChildNodes.OfType(Of XmlElement)().Where(Function(e) e.NamespaceURI = SignedXml.XmlDsigNamespaceUrl).ToList()
            copy.RemoveChild(signature)
        Next
        For Each sentAt As XmlElement In copy.GetElementsByTagName("datumVrijemeSlanja", zahtjev.NamespaceURI)
            sentAt.InnerText = ""
        Next
        Return copy.OuterXml
    End Function

    ''' <summary>
    ''' The reply the client reads by qualified name: fis:prihvacenZahtjev (EvidentirajERacun) or
    ''' eizv:prihvacenZahtjev, and on a refusal greska/sifra/opis under the same prefix.
    ''' </summary>
    Private Shared Function Reply(zahtjev As XmlElement, number As String, sifra As String, opis As String) As StubResponse
        Dim ns As XNamespace = zahtjev.NamespaceURI
        Dim prefix = If(zahtjev.NamespaceURI = EfisNs, "fis", "eizv")
        Dim soap As XNamespace = SoapNs
        Dim odgovor As New XElement(ns + "Odgovor",
            New XElement(ns + "idZahtjeva", zahtjev.GetAttribute("id", zahtjev.NamespaceURI)))
        If number IsNot Nothing Then odgovor.Add(New XElement(ns + "brojDokumenta", number))
        odgovor.Add(New XElement(ns + "prihvacenZahtjev", If(sifra Is Nothing, "true", "false")))
        If sifra IsNot Nothing Then
            odgovor.Add(New XElement(ns + "greska", New XElement(ns + "sifra", sifra), New XElement(ns + "opis", opis)))
        End If
        Dim envelope As New XElement(soap + "Envelope",
            New XAttribute(XNamespace.Xmlns + "soapenv", SoapNs),
            New XElement(soap + "Body",
                New XElement(ns + zahtjev.LocalName.Replace("Zahtjev", "Odgovor"),
                    New XAttribute(XNamespace.Xmlns + prefix, ns.NamespaceName),
                    New XElement(ns + "datumVrijemeOdgovora", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.ffff")),
                    odgovor)))
        Return StubResponse.Text(200, envelope.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8")
    End Function

    ''' <summary>A SOAP 1.1 fault (HTTP 500) for what is no request of this service at all.</summary>
    Private Shared Function Fault(text As String) As StubResponse
        Dim soap As XNamespace = SoapNs
        Dim envelope As New XElement(soap + "Envelope",
            New XAttribute(XNamespace.Xmlns + "soapenv", SoapNs),
            New XElement(soap + "Body",
                New XElement(soap + "Fault", New XElement("faultcode", "soapenv:Client"), New XElement("faultstring", text))))
        Return StubResponse.Text(500, envelope.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8")
    End Function

    ''' <summary>SignedXml whose id lookup also finds wsu:Id, eiz:id and efis:id, in that order.</summary>
    Private Class IdSignedXml
        Inherits SignedXml

        Public Sub New(doc As XmlDocument)
            MyBase.New(doc)
        End Sub

        Public Overrides Function GetIdElement(doc As XmlDocument, id As String) As XmlElement
            Dim found = MyBase.GetIdElement(doc, id)
            For Each pair In {("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd", "Id"),
                              ("eiz", EizNs, "id"), ("efis", EfisNs, "id")}
                If found IsNot Nothing Then Exit For
                Dim manager As New XmlNamespaceManager(doc.NameTable)
                manager.AddNamespace(pair.Item1, pair.Item2)
                found = doc.SelectNodes("//*[@" & pair.Item1 & ":" & pair.Item3 & "]", manager).OfType(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute(pair.Item3, pair.Item2) = id)
            Next
            Return found
        End Function
    End Class
End Class
