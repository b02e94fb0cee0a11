Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports eRacunV2.FinaUblSigner
Imports Xunit

Public Class UblSignerTests

    ''' <summary>
    ''' Signs a generated UBL invoice with a fresh certificate, then checks that validation passes
    ''' on the untouched text, fails once the amount is changed, and that a second signing is
    ''' refused.
    ''' </summary>
    <Fact>
    Public Sub SignUBLDocument_ThenValidateUblSignature_TrueUntilTampered()
        Dim certificate = NewCertificate("UBL Signer Test")
        Dim signer As New UBLSigner(certificate, "Invoice")
        ' The signed bytes are decoded as UTF-8 so the later checks can edit the amount with a
        ' plain string Replace.
        Dim signed = Encoding.UTF8.GetString(signer.SignUBLDocument(Encoding.UTF8.GetBytes(Invoice("UBL-1/1/1", amount:="125.00"))))
        Assert.Contains("xmlns=""http://www.w3.org/2000/09/xmldsig#""", signed)

        ' Verify() accepts a self-signed certificate only while it is a trusted root.
        Using store As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            ' Only the public certificate, rebuilt from RawData, goes into the user's root store.
            ' The same object is removed in Finally, so the store is restored even when an
            ' assertion fails.
            Dim publicOnly = X509CertificateLoader.LoadCertificate(certificate.RawData)
            store.Add(publicOnly)
            Try
                Assert.True(signer.ValidateUblSignature(signed))
                ' Changing the text of the amount element under the signature must make validation
                ' return False.
                Assert.False(signer.ValidateUblSignature(signed.Replace(">125.00<", ">999.00<")))

                ' An invoice signed as it was indented, here by the library's own enveloped signature.
                Dim indented As New Xml.XmlDocument() With {.PreserveWhitespace = True}
                indented.LoadXml(Invoice("UBL-1/1/2").Replace("<Invoice ", "<Invoice Id=""ID-11FA8823-14DA-4B71-96B0-EDF501E9435F"" "))
                Call New Porezna().CreateRequestSignature(indented, certificate, indented.DocumentElement)
                Assert.True(signer.ValidateUblSignature(indented.OuterXml))
            Finally
                store.Remove(publicOnly)
            End Try
        End Using

        ' Runs after the certificate has left the root store, and expects this exact message for
        ' input that already carries a signature.
        Dim ex = Assert.Throws(Of UBLSignerException)(Function() signer.SignUBLDocument(Encoding.UTF8.GetBytes(signed)))
        Assert.Equal("Document is already signed.", ex.Message)
    End Sub

End Class

Public Class JsonToolsTests

    <Fact>
    Public Sub ReadsAReply()
        Dim tools As New JsonTools()
        Dim reply = "{""ElectronicId"":42,""DocumentNr"":""R-1"",""Items"":[{""a"":1},{""a"":2}]}"
        Assert.True(tools.IsValidJson(reply))
        ' A truncated object must be reported as invalid JSON rather than throw.
        Assert.False(tools.IsValidJson("{""ElectronicId"":"))
        Assert.True(tools.HasProperty(reply, "DocumentNr"))
        Assert.False(tools.HasProperty(reply, "StatusId"))
        Assert.Equal("42", tools.GetPropertyValue(reply, "ElectronicId"))
        Dim items = tools.GetArray(tools.GetPropertyValue(reply, "Items"))
        Assert.Equal(2, items.Length)
        ' Array elements come back as text. The space after the colon shows that each element is
        ' reformatted rather than cut from the compact input.
        Assert.Contains("""a"": 2", items(1))
    End Sub

End Class

Public Class SignedXmlWithIdTests

    <Fact>
    Public Sub GetIdElement_TakesTheIdLiterally()
        Dim doc As New Xml.XmlDocument()
        ' The wsu and efis prefixes are declared on the root. The &quot; entities put literal
        ' double quotes into b's id.
        doc.LoadXml("<r xmlns:wsu=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"" " &
                    "xmlns:efis=""http://www.porezna-uprava.gov.hr/fin/2024/types/eFiskalizacija"">" &
                    "<a wsu:Id=""x""/><b wsu:Id=""naziv &quot;R-1&quot;""/><c efis:id=""y""/></r>")
        Dim signedXml As New SignedXmlWithId(doc)
        ' An id that contains double quotes still finds b, so the value is matched as given,
        ' quotes included.
        Assert.Equal("b", signedXml.GetIdElement(doc, "naziv ""R-1""").Name)
        ' A lowercase efis:id attribute is recognised as well as wsu:Id.
        Assert.Equal("c", signedXml.GetIdElement(doc, "y").Name)
        ' An id that no element carries gives Nothing rather than an exception.
        Assert.Null(signedXml.GetIdElement(doc, "z"))
    End Sub

End Class
