Imports System.Security.Cryptography.Xml
Imports System.Xml

''' <summary>
''' Extends the id lookup of SignedXml, which matches only unqualified Id, ID and id attributes, to
''' also match wsu:Id, eiz:id and efis:id. Lookups run in that order after the base lookup, and the
''' first hit wins.
''' </summary>
Public Class SignedXmlWithId
    Inherits SignedXml

    Public Sub New(xml As XmlDocument)
        MyBase.New(xml)
    End Sub

    Public Sub New(xmlElement As XmlElement)
        MyBase.New(xmlElement)
    End Sub

    Public Overrides Function GetIdElement(doc As XmlDocument, id As String) As XmlElement
        Dim idElem As XmlElement = MyBase.GetIdElement(doc, id)

        If idElem Is Nothing Then
            Dim manager As New XmlNamespaceManager(doc.NameTable)

            ' WCF generates the wsu:Id
            manager.AddNamespace("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
            ' The id is compared as a value, not written into the XPath expression, so any id is
            ' taken literally. The first match in document order wins.
            idElem = doc.SelectNodes("//*[@wsu:Id]", manager).OfType(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute("Id", manager.LookupNamespace("wsu")) = id)
        End If

        ' fallback for elements whose id attribute is in the eIzvjestavanje namespace
        If idElem Is Nothing Then
            Dim manager As New XmlNamespaceManager(doc.NameTable)

            ' Fiskalizacija generates the "id" attribute in eiz:dokument instead of wsu:Id declaration
            manager.AddNamespace("eiz", "http://www.porezna-uprava.gov.hr/fin/2024/types/eIzvjestavanje")
            idElem = doc.SelectNodes("//*[@eiz:id]", manager).OfType(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute("id", manager.LookupNamespace("eiz")) = id)
        End If

        ' fallback for elements whose id attribute is in the eFiskalizacija namespace
        If idElem Is Nothing Then
            Dim manager As New XmlNamespaceManager(doc.NameTable)

            ' Fiskalizacija generates the "id" attribute in efis:Racun instead of wsu:Id declaration
            manager.AddNamespace("efis", "http://www.porezna-uprava.gov.hr/fin/2024/types/eFiskalizacija")
            idElem = doc.SelectNodes("//*[@efis:id]", manager).OfType(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute("id", manager.LookupNamespace("efis")) = id)
        End If

        Return idElem
    End Function
End Class
