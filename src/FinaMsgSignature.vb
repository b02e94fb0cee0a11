Imports System
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions
Imports System.Xml

Public Module FinaMsgSignature

    ''' <summary>
    ''' Re-signs a SOAP message whose wsse:Security header already holds a ds:Signature template,
    ''' using the certificate's RSA private key, and returns the same document instance after the
    ''' signed element has been swapped in.
    ''' </summary>
    Function CreateRequestSignature(soapMessage As XmlDocument, certificate As X509Certificate2) As XmlDocument

        ' Ustvarite instanco SignedXml, ki vsebuje podpis.
        Dim signedXml As SignedXmlWithId = New SignedXmlWithId(soapMessage)

        Dim ns = New XmlNamespaceManager(soapMessage.NameTable)
        ns.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        ns.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        ' Naložite obstoječi podpis iz NODE-a.
        Dim node As XmlNode = soapMessage.SelectSingleNode("//wsse:Security/ds:Signature", ns)
        ' Without an existing Signature under wsse:Security there is nothing to load the
        ' references from, so the call stops here.
        If node Is Nothing Then Throw New Exception("Signature not found in the SOAP message.")
        signedXml.LoadXml(CType(node, XmlElement))
        signedXml.SigningKey = certificate.GetRSAPrivateKey

        ' Izračunajte podpis.
        signedXml.ComputeSignature()

        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

        ' SetPrefix gives the ds prefix to each node of the generated signature that has no
        ' prefix, so the element takes the ds-prefixed form the queries below expect.
        SetPrefix("ds", xmlDigitalSignature)

        ' Naložite celoten podpis za ponovni izračun podpisa.
        signedXml.LoadXml(xmlDigitalSignature)

        ' The value is computed a second time from the prefixed element with its reference list
        ' emptied, and that result is what gets written back into the element.
        signedXml.SignedInfo.References.Clear()

        signedXml.ComputeSignature()

        Dim signatureValue As String = Convert.ToBase64String(signedXml.SignatureValue)

        ReplaceSignature(xmlDigitalSignature, signatureValue)

        ' Zamenjajte digitalni podpis v dokumentu.
        Dim securityNode As XmlNode = soapMessage.SelectSingleNode("//wsse:Security", ns)
        Dim signatureNode As XmlNode = soapMessage.SelectSingleNode("//ds:Signature", ns)
        ' The query takes the first ds:Signature anywhere in the document, and ReplaceChild throws
        ' unless that node is a direct child of the Security element.
        securityNode.ReplaceChild(xmlDigitalSignature, signatureNode)

        Return soapMessage
    End Function

    ''' <summary>
    ''' Walks the subtree depth first. A node that already has a prefix passes its own prefix down
    ''' to its children instead of the one it was given.
    ''' </summary>
    Private Sub SetPrefix(prefix As String, node As XmlNode)
        If String.IsNullOrEmpty(node.Prefix) Then
            node.Prefix = prefix
        Else
            prefix = node.Prefix
        End If

        For Each child As XmlNode In node.ChildNodes
            SetPrefix(prefix, child)
        Next
    End Sub

    Private Sub ReplaceSignature(signature As XmlElement, newValue As String)
        If signature Is Nothing Then Throw New ArgumentNullException("signature")
        If signature.OwnerDocument Is Nothing Then Throw New ArgumentException("No owner document", "signature")

        Dim namespaceManager = New XmlNamespaceManager(signature.OwnerDocument.NameTable)
        namespaceManager.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")

        Dim signatureElement As XmlNode = signature.SelectSingleNode("ds:SignatureValue", namespaceManager)
        If signatureElement Is Nothing Then Throw New Exception("Signature does not contain 'ds:SignatureValue'")

        ' Only the text of SignatureValue changes. Base64 contains no markup characters, so
        ' assigning it as InnerXml gives a single text node.
        signatureElement.InnerXml = newValue
    End Sub

End Module
