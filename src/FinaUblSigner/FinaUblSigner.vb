Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Numerics

Namespace FinaUblSigner
''' <summary>
''' Enkratno podpisovanje UBL dokumenta z uporabo enega certifikata.
''' </summary>
Public Class UBLSigner
    ''' <summary>
    ''' Both constructors reject a certificate without a private key, because CustomSignedXml signs
    ''' with its RSA private key.
    ''' </summary>
    Private ReadOnly certificate As X509Certificate2
    Private ReadOnly tagName As String
    ''' <summary>
    ''' Replaced by each signing call. It holds the document being signed so that helper methods
    ''' create their nodes inside it.
    ''' </summary>
    Private xmlDocument As XmlDocument

    Private Shared ReadOnly VERSION As String = "v1.0.0_NET"
    ''' <summary>
    ''' Looked up by qualified name, so the holder must carry exactly the sac prefix, which
    ''' GenerateUBLSignatureExtensionElement gives it.
    ''' </summary>
    Private Shared ReadOnly UBL_SIGNATURE_HOLDER_ELEMENT As String = "sac:SignatureInformation"

    Private Shared ReadOnly XPATH_SUBTRACT_UBL_EXT As String = "here()/ancestor::ext:UBLExtensions/ext:UBLExtension[last()]"
    ''' <summary>
    ''' These prefixes fix the qualified names sig:UBLDocumentSignatures and
    ''' sac:SignatureInformation that later GetElementsByTagName lookups search for.
    ''' </summary>
    Private Shared ReadOnly UBL_EXTENSION_PREFIX As String = "ext"
    Private Shared ReadOnly UBL_SIGNATURE_PREFIX As String = "sig"
    Private Shared ReadOnly UBL_SIGNATURE_AGGREGATE_PREFIX As String = "sac"

    Public Sub New(ByVal certificate As X509Certificate2, tagName As String)
        If Not certificate.HasPrivateKey Then
            Throw New UBLSignerException("Certificate does not contain a private key.")
        End If
        Me.certificate = certificate
        Me.tagName = tagName
        CreateDocument(tagName)
    End Sub

    Public Sub New(pathToCertificate As String, certificatePassword As String, tagName As String)
        Try
            Dim certificateBytes = File.ReadAllBytes(pathToCertificate)
            ' The key flags make the private key exportable and keep it persisted in the key store
            ' after this object is released.
            certificate = New X509Certificate2(certificateBytes, certificatePassword,
                                               X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet)
        Catch ex As Exception
            ' Any read or decode failure is wrapped, and the original exception is kept as the
            ' inner exception.
            Throw New UBLSignerException(String.Format("Failed to load certificate from '{0}'. Password might be incorrect.", pathToCertificate), ex)
        End Try

        If Not certificate.HasPrivateKey Then
            Throw New UBLSignerException("Certificate does not contain a private key.")
        End If

        Me.tagName = tagName
        CreateDocument(tagName)
    End Sub

    ''' <summary>
    ''' Takes a serialized UBL document and returns a new byte array with an enveloped signature
    ''' inserted. The input array is only read.
    ''' </summary>
    Public Function SignUBLDocument(inputByteArray As Byte()) As Byte()
        Return ProcessSignUBLDocument(inputByteArray)
    End Function

    ''' <summary>
    ''' The order matters: load, strip whitespace text, add the holder, compute and append the
    ''' signature, check the result, serialize. Whitespace goes before signing so the digest covers
    ''' the same compact form that is written out.
    ''' </summary>
    Private Function ProcessSignUBLDocument(inputXml As Byte()) As Byte()
        Try
            ' Naloži XML dokument
            xmlDocument = New XmlDocument() With {.PreserveWhitespace = False}
            Using ms As New MemoryStream(inputXml)
                xmlDocument.Load(ms)
            End Using

            RemoveWhiteSpaces(xmlDocument)
            AddSignatureExtension(xmlDocument, tagName)
            AppendSignature(xmlDocument, tagName)

            Dim signatureElements = xmlDocument.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
            ' AddSignatureExtension already rejected documents that were signed, so exactly one
            ' dsig Signature must exist now.
            If signatureElements.Count <> 1 Then
                Throw New UBLSignerException("Invalid signature! 'Signature' element not found in document.")
            End If

            Using ms As New MemoryStream()
                ' UTF-8 is written without a byte-order mark and without indentation. Indenting
                ' would add whitespace nodes inside the signed content and change its digest when
                ' it is verified.
                Dim settings As XmlWriterSettings = New XmlWriterSettings() With {
                    .Encoding = New UTF8Encoding(False),
                    .Indent = False,
                    .OmitXmlDeclaration = False
                }
                Using xmlWriter As XmlWriter = XmlWriter.Create(ms, settings)
                    xmlDocument.Save(xmlWriter)
                End Using
                Return ms.ToArray()   ' Vrne XML kot byte array
            End Using
        Catch ex As UBLSignerException
            ' Rethrown as is, so that the outer handler does not wrap this exception a second
            ' time.
            Throw
        Catch ex As Exception
            Throw New UBLSignerException("Error signing XML document.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a placeholder root named after tagName. For example, "Invoice" gets the default
    ''' namespace ending in Invoice-2, plus declarations for cbc, cac, ext and exthr.
    ''' ProcessSignUBLDocument later replaces this document with the loaded input.
    ''' </summary>
    Private Sub CreateDocument(tagName As String)
        xmlDocument = New XmlDocument()
        Dim rootElement As XmlElement = xmlDocument.CreateElement(tagName)
        rootElement.SetAttribute("xmlns", String.Format("urn:oasis:names:specification:ubl:schema:xsd:{0}-2", tagName))
        rootElement.SetAttribute("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        rootElement.SetAttribute("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        rootElement.SetAttribute("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        rootElement.SetAttribute("xmlns:exthr", "urn:invoice:hr:schema:xsd:CommonExtensionComponents-1")
        xmlDocument.AppendChild(rootElement)
    End Sub
    '/**
    '    * Doda Signature Extension Element v UBL dokument.
    '    * @param xmlDocument - UBL XML dokument
    '    */
    Private Sub AddSignatureExtension(document As XmlDocument, tagName As String)
        ' GenerateUBLSignatureExtensionElement creates its nodes from this field, so they must
        ' belong to this document. AppendChild rejects nodes owned by another document.
        xmlDocument = document

        ' GetElementsByTagName compares qualified names, so a root written as ubl:Invoice is not
        ' found for the tagName "Invoice".
        Dim documentElements = xmlDocument.GetElementsByTagName(tagName)
        If documentElements.Count = 0 Then
            Throw New UBLSignerException(String.Format("Document does not contain '{0}' element for signing!", tagName))
        End If
        Dim docExtElements = xmlDocument.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
        If docExtElements.Count > 0 Then
            Throw New UBLSignerException("Document is already signed.")
        End If

        Dim extensionElement = GenerateUBLSignatureExtensionElement()
        Dim existingSigExtElement = xmlDocument.GetElementsByTagName("sig:UBLDocumentSignatures")

        ' An existing signatures container has all its children removed and then receives one
        ' fresh sac:SignatureInformation holder.
        If existingSigExtElement.Count > 0 Then
            Dim signaturesExtElement = existingSigExtElement(0)
            Dim signInformationElement = xmlDocument.CreateElement(UBL_SIGNATURE_AGGREGATE_PREFIX, "SignatureInformation", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")
            If signaturesExtElement.FirstChild IsNot Nothing Then
                signaturesExtElement.RemoveAll()
            End If
            signaturesExtElement.AppendChild(signInformationElement)
        Else
            Dim extensionNodes = xmlDocument.GetElementsByTagName("ext:UBLExtensions")
            Dim extNode As XmlNode
            ' When ext:UBLExtensions is missing, it is created and placed ahead of every other
            ' child of the root.
            If extensionNodes.Count = 0 Then
                ' Item 0 is the root when the root's name equals tagName, because document order
                ' lists the root first.
                Dim rootElement = documentElements(0)
                extNode = xmlDocument.CreateElement("ext", "UBLExtensions", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
                If rootElement.FirstChild IsNot Nothing Then
                    rootElement.InsertBefore(extNode, rootElement.FirstChild)
                Else
                    rootElement.AppendChild(extNode)
                End If
            Else
                extNode = extensionNodes.Item(0)
            End If
            extNode.AppendChild(extensionElement)
        End If
    End Sub

    ''' <summary>
    ''' Builds the signature with a fresh GUID as the id root, computes it over the whole document,
    ''' then places the ds:Signature inside the sac:SignatureInformation holder.
    ''' </summary>
    Private Sub AppendSignature(document As XmlDocument, tagName As String)

        'ustvarite id
        Dim signatureId As String = Guid.NewGuid.ToString()
        'ustvarite signing object
        Dim signedXml As New CustomSignedXml(document, certificate, signatureId, tagName)

        Dim extensionNodes = document.GetElementsByTagName(UBL_SIGNATURE_HOLDER_ELEMENT)
        If extensionNodes.Count = 0 Then
            Throw New UBLSignerException(String.Format("Signature holder element '{0}' not found.", UBL_SIGNATURE_HOLDER_ELEMENT))
        End If

        ' Izračunaj podpis
        signedXml.ComputeSignature()
        ' The data reference excludes the sig:UBLDocumentSignatures subtree, so inserting the
        ' signature there after computing leaves the digest valid. ImportNode copies the generated
        ' element into this document so AppendChild accepts it.
        extensionNodes(0).AppendChild(document.ImportNode(signedXml.GetXml, True))
    End Sub

    Private Function GenerateUBLSignatureExtensionElement() As XmlNode
        ' The sig and sac namespaces are declared on the extension element, so the nested elements
        ' serialize with those prefixes. The structure is ext:UBLExtension, then
        ' ext:ExtensionContent, then sig:UBLDocumentSignatures, then sac:SignatureInformation.
        Dim extensionNode = xmlDocument.CreateElement(UBL_EXTENSION_PREFIX, "UBLExtension", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        extensionNode.SetAttribute("xmlns:sig", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")
        extensionNode.SetAttribute("xmlns:sac", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")

        Dim extContentNode = xmlDocument.CreateElement(UBL_EXTENSION_PREFIX, "ExtensionContent", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")

        Dim ublDocSigNode = xmlDocument.CreateElement(UBL_SIGNATURE_PREFIX, "UBLDocumentSignatures", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")
        Dim sigInfoNode = xmlDocument.CreateElement(UBL_SIGNATURE_AGGREGATE_PREFIX, "SignatureInformation", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")

        extensionNode.AppendChild(extContentNode)
        extContentNode.AppendChild(ublDocSigNode)
        ublDocSigNode.AppendChild(sigInfoNode)

        Return extensionNode
    End Function

    ''' <summary>
    ''' Nodes are collected first and removed afterwards, because removing them during the recursive
    ''' walk would change ChildNodes while it is being enumerated.
    ''' </summary>
    Private Sub RemoveWhiteSpaces(doc As XmlDocument)
        Dim whitespaceNodes As List(Of XmlNode) = New List(Of XmlNode)()
        FindWhitespaceNodes(doc.DocumentElement, whitespaceNodes)

        For Each node As XmlNode In whitespaceNodes
            node.ParentNode?.RemoveChild(node)
        Next
    End Sub

    Private Sub FindWhitespaceNodes(node As XmlNode, whitespaceNodes As List(Of XmlNode))
        If node Is Nothing Then Return

        ' Whitespace nodes and Text nodes made only of whitespace are collected.
        ' SignificantWhitespace nodes and text containing any other character stay.
        If node.NodeType = XmlNodeType.Whitespace OrElse (node.NodeType = XmlNodeType.[Text] AndAlso String.IsNullOrWhiteSpace(node.Value)) Then
            whitespaceNodes.Add(node)
        End If

        For Each child As XmlNode In node.ChildNodes
            FindWhitespaceNodes(child, whitespaceNodes)
        Next
    End Sub

    ''' <summary>
    ''' Validate an UBL formatted XML document with a FINA signature
    ''' </summary>
    ''' <param name="xml">String containing a Fina signed UBL XML document</param>
    ''' <returns>True if the signature is valid and false otherwise</returns>
    Public Function ValidateUblSignature(xml As String) As Boolean
        ' Whitespace is kept: the signer hashed the document as it was laid out.
        Dim doc As New XmlDocument() With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        Dim signedXml As New SignedXmlWithId(doc)
        ' Find the "Signature" node.
        Dim signatureNode As XmlNode = doc.GetElementsByTagName("Signature")(0)

        If signatureNode Is Nothing Then
            signatureNode = doc.GetElementsByTagName("ds:Signature")(0)
        End If

        If signatureNode Is Nothing Then
            Throw New Exception("Signature element not found.")
        End If

        ' Load the signature node.
        signedXml.LoadXml(CType(signatureNode, XmlElement))
        ' SignedXml refuses XPath transforms by default. Adding this URI lets the data reference
        ' made by CustomSignedXml be checked.
        signedXml.SafeCanonicalizationMethods.Add("http://www.w3.org/TR/1999/REC-xpath-19991116")
        ' The certificate is read from the document's own first ds:X509Certificate. Verify checks
        ' its chain under the default system policy before its public key is used.
        Dim serverCertificate As X509Certificate2 = ExtractCertificate(doc)
        ' Check if the certificate is valid; a signature from an invalid certificate is rejected.
        If Not serverCertificate.Verify() Then
            Console.WriteLine("Certificate is not valid.")
            Return False
        End If

        Dim key As RSA = serverCertificate.GetRSAPublicKey

        ' Check the signature. Return true if the signature verifies, false otherwise.
        Return signedXml.CheckSignature(key)
    End Function

    ''' <summary>
    ''' Returns the certificate in the first ds:X509Certificate element anywhere in the document.
    ''' The text must be base64 certificate data, otherwise FromBase64String or the constructor
    ''' throws.
    ''' </summary>
    Public Function ExtractCertificate(xmlDoc As XmlDocument) As X509Certificate2
        ' Namespace manager for the XML document
        Dim ns = New XmlNamespaceManager(xmlDoc.NameTable)
        ns.AddNamespace("wsse", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
        ns.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")

        ' Poišči 'X509Certificate' node
        Dim tokenNode As XmlNode = xmlDoc.SelectSingleNode("//ds:X509Certificate", ns)
        If tokenNode Is Nothing Then
            Throw New Exception("BinarySecurityToken not found in the SOAP message.")
        End If

        ' Pridobi base64 encoded certifikat string
        Dim certificateString As String = tokenNode.InnerText

        ' Dekodiraj certifikat string v byte array
        Dim certificateBytes As Byte() = Convert.FromBase64String(certificateString)

        ' Sestavi certifikat iz byte array
        Return New X509Certificate2(certificateBytes)
    End Function
End Class

''' <summary>
''' Builds the signature with two references: one to the whole document minus the signatures
''' container, and one to the XAdES SignedProperties carried in a ds:Object. It adds KeyInfo with
''' the certificate. Every id is derived from the given signature id.
''' </summary>
Class CustomSignedXml
    Inherits SignedXml

    Private ReadOnly certificate As X509Certificate2
    Private ReadOnly signatureId As String
    Private ReadOnly tagName As String
    Private ReadOnly document As XmlDocument
    ''' <summary>
    ''' Records the objects added through AddObject. GetIdElement searches them because their
    ''' content lives outside the signed document.
    ''' </summary>
    Private ReadOnly _dataObjects As New List(Of DataObject)()

    Public Sub New(document As XmlDocument, ByVal cert As X509Certificate2, sigId As String, tag As String)
        MyBase.New(document)
        Me.document = document
        Me.certificate = cert
        Me.signatureId = sigId
        Me.tagName = tag

        ' SignedInfo is canonicalized with inclusive C14N and signed with RSA-SHA256.
        Me.SignedInfo.CanonicalizationMethod = "http://www.w3.org/TR/2001/REC-xml-c14n-20010315"
        Me.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA256Url

        Me.SigningKey = certificate.GetRSAPrivateKey
        ' This id must match the QualifyingProperties Target. For example, sigId "abc" gives Id
        ' "signature-abc" and Target "#signature-abc".
        Me.Signature.Id = String.Format("signature-{0}", sigId)

        Me.AddReferences()
        Me.AddKeyInfo()
        Me.AddSignaturePropertiesObject()
    End Sub

    Private Sub AddReferences()
        Me.AddReference(CreateDataReference())

        Me.AddReference(CreateSignaturePropertiesReference())
    End Sub

    Private Function CreateDataReference() As Reference
        ' The empty URI selects the whole containing document. The XPath transform then drops
        ' every node at or inside sig:UBLDocumentSignatures, so the signature placed there later
        ' does not alter the digest.
        Dim dataReference = New Reference("")
        dataReference.DigestMethod = SignedXml.XmlDsigSHA256Url

        Dim doc As New XmlDocument()
        Dim xPathElement = doc.CreateElement("XPath")
        xPathElement.InnerText = "not(ancestor-or-self::sig:UBLDocumentSignatures)"
        Dim xPathTrans As New XmlDsigXPathTransform()
        ' The sig prefix in the expression is resolved from namespace declarations on the XPath
        ' element, hence this attribute.
        xPathElement.SetAttribute("xmlns:sig", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")
        ' SelectNodes(".") wraps the element itself in a node list, the form LoadInnerXml takes.
        xPathTrans.LoadInnerXml(xPathElement.SelectNodes("."))
        dataReference.AddTransform(xPathTrans)

        Return dataReference
    End Function

    Private Function CreateSignaturePropertiesReference() As Reference
        ' The URI points at the Id set on xades:SignedProperties, for example
        ' "#signedproperties-abc". The Type marks the target as XAdES signed properties.
        Dim signaturePropertiesReference As New Reference(String.Format("#signedproperties-{0}", signatureId))
        signaturePropertiesReference.DigestMethod = SignedXml.XmlDsigSHA256Url
        signaturePropertiesReference.Type = "http://uri.etsi.org/01903#SignedProperties"
        signaturePropertiesReference.AddTransform(New XmlDsigExcC14NTransform())
        Return signaturePropertiesReference
    End Function

    Private Sub AddKeyInfo()
        Me.KeyInfo = New KeyInfo()
        ' The certificate is written into ds:X509Data/ds:X509Certificate, which ExtractCertificate
        ' reads back during validation.
        Me.KeyInfo.AddClause(New KeyInfoX509Data(Me.certificate))
    End Sub

    Private Sub AddSignaturePropertiesObject()
        Dim signaturePropertiesObject As New DataObject()
        ' QualifyingProperties lives in its own XmlDocument. Through the shadowing AddObject
        ' below, this object is also recorded in _dataObjects.
        signaturePropertiesObject.Data = CreateXAdESQualifyingProperties().SelectNodes(".")
        Me.AddObject(signaturePropertiesObject)
    End Sub

    Private Function CreateXAdESQualifyingProperties() As XmlElement
        Dim doc As New XmlDocument()
        Dim qualifyingProperties As XmlElement = doc.CreateElement("xades", "QualifyingProperties", "http://uri.etsi.org/01903/v1.3.2#")
        qualifyingProperties.SetAttribute("Target", String.Format("#signature-{0}", signatureId))
        Dim signedProperties As XmlElement = doc.CreateElement("xades", "SignedProperties", "http://uri.etsi.org/01903/v1.3.2#")
        signedProperties.SetAttribute("Id", String.Format("signedproperties-{0}", signatureId))
        Dim signedSignatureProperties As XmlElement = doc.CreateElement("xades", "SignedSignatureProperties", "http://uri.etsi.org/01903/v1.3.2#")
        Dim signingTime As XmlElement = doc.CreateElement("xades", "SigningTime", "http://uri.etsi.org/01903/v1.3.2#")
        ' Local time with its UTC offset from "K", for example a time part of 14:05:09.123+01:00.
        signingTime.InnerText = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffK")
        signedSignatureProperties.AppendChild(signingTime)
        Dim signingCertificate As XmlElement = doc.CreateElement("xades", "SigningCertificate", "http://uri.etsi.org/01903/v1.3.2#")
        Dim cert As XmlElement = doc.CreateElement("xades", "Cert", "http://uri.etsi.org/01903/v1.3.2#")
        Dim certDigest As XmlElement = doc.CreateElement("xades", "CertDigest", "http://uri.etsi.org/01903/v1.3.2#")
        ' An empty prefix in the dsig namespace makes these elements declare that namespace as
        ' their default.
        Dim digestMethod As XmlElement = doc.CreateElement("", "DigestMethod", SignedXml.XmlDsigNamespaceUrl)
        digestMethod.SetAttribute("Algorithm", SignedXml.XmlDsigSHA256Url)
        certDigest.AppendChild(digestMethod)
        Dim digestValue As XmlElement = doc.CreateElement("", "DigestValue", SignedXml.XmlDsigNamespaceUrl)
        ' The SHA-256 of the certificate's raw bytes is 32 bytes, which gives a 44-character
        ' base64 string.
        digestValue.InnerText = CalculateSha256Hash(Me.certificate)
        certDigest.AppendChild(digestValue)
        cert.AppendChild(certDigest)
        Dim issuerSerial As XmlElement = doc.CreateElement("xades", "IssuerSerial", "http://uri.etsi.org/01903/v1.3.2#")
        Dim issuerName As XmlElement = doc.CreateElement("", "X509IssuerName", SignedXml.XmlDsigNamespaceUrl)
        issuerName.InnerText = Me.certificate.IssuerName.Name
        issuerSerial.AppendChild(issuerName)
        Dim serialNumber As XmlElement = doc.CreateElement("", "X509SerialNumber", SignedXml.XmlDsigNamespaceUrl)
        ' The hex serial string is turned into decimal. For example, "0A1F" becomes "2591".
        serialNumber.InnerText = BigInteger.Parse(Me.certificate.GetSerialNumberString(), NumberStyles.HexNumber).ToString()
        issuerSerial.AppendChild(serialNumber)
        cert.AppendChild(issuerSerial)
        signingCertificate.AppendChild(cert)
        signedSignatureProperties.AppendChild(signingCertificate)
        signedProperties.AppendChild(signedSignatureProperties)
        qualifyingProperties.AppendChild(signedProperties)
        Return qualifyingProperties
    End Function

    Private Function CalculateSha256Hash(certificate As X509Certificate2) As String
        Using sha256Hash As SHA256 = SHA256.Create()
            Dim hashBytes As Byte() = sha256Hash.ComputeHash(certificate.RawData)
            Return Convert.ToBase64String(hashBytes)
        End Using
    End Function

    Private Function ExtractCNFromSubject(subject As String) As String
        Dim parts As String() = subject.Split(","c)
        For Each part As String In parts
            Dim trimmedPart As String = part.Trim()
            If trimmedPart.StartsWith("CN=") Then
                Return trimmedPart.Substring(3)
            End If
        Next
        Return If(parts.Length > 0, parts(0).Replace("CN=", ""), "Unknown")
    End Function

    Private Function CreateTimestamp() As String
        Dim utcDateTime As DateTime = DateTime.UtcNow
        Dim offset As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(utcDateTime)
        Dim hoursOffset As Integer = Math.Abs(offset.Hours)

        Return $"D:{utcDateTime}+{hoursOffset}'00'"
    End Function

    ''' <summary>
    ''' The base lookup searches only the given document. If it finds nothing, the recorded data
    ''' objects are searched, which is how "signedproperties-…" resolves. An empty id yields
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetIdElement(document As XmlDocument, idValue As String) As XmlElement
        If String.IsNullOrEmpty(idValue) Then Return Nothing

        Dim xmlElement = MyBase.GetIdElement(document, idValue)

        ' base element is resolved on signature validation to be a ds:Reference URI attribute
        If xmlElement IsNot Nothing Then
            Return xmlElement
        End If

        If _dataObjects.Count = 0 Then
            Return Nothing
        End If

        For Each obj In _dataObjects
            xmlElement = FindNodeWithPrefix(obj.Data, "Id", idValue)

            If xmlElement IsNot Nothing Then
                Return xmlElement
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches depth first, checking each node for an attribute named exactly idKey before
    ''' descending into its children. The first match wins.
    ''' </summary>
    Private Function FindNodeWithPrefix(nodeList As XmlNodeList, idKey As String, idValue As String) As XmlElement
        For Each childNode As XmlNode In nodeList
            Dim idAttribute As XmlAttribute = childNode.Attributes(idKey)

            If idAttribute IsNot Nothing AndAlso idAttribute.Value = idValue Then
                Return CType(childNode, XmlElement)
            End If

            If Not childNode.HasChildNodes Then Continue For

            Dim returnElement As XmlElement = FindNodeWithPrefix(childNode.ChildNodes, idKey, idValue)

            If returnElement IsNot Nothing Then
                Return returnElement
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' This shadows the base method rather than overriding it. Only calls made through a
    ''' CustomSignedXml reference, as in AddSignaturePropertiesObject, are recorded for
    ''' GetIdElement.
    ''' </summary>
    Public Shadows Sub AddObject(dataObject As DataObject)
        MyBase.AddObject(dataObject)
        _dataObjects.Add(dataObject)
    End Sub


End Class

''' <summary>
''' Raised for signing failures. Other exceptions during signing are wrapped in it, with the cause
''' kept as the inner exception.
''' </summary>
Public Class UBLSignerException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)

    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class

End Namespace
