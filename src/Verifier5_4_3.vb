' Checks that the first bibliography source in the worked document's first custom XML part matches
' the answer's in source type, author and publisher. The helper parses the raw part with
' XmlDocument. It then rebuilds each matching element as a typed Open XML object so that its child
' properties can be read.
Imports DocumentFormat.OpenXml
Imports System.Xml
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSource As Bibliography.Source = GetElementsByTagName(Of Bibliography.Source)(WorkDocument.Document.MainDocumentPart.CustomXmlParts.FirstOrDefault, "b:Source").FirstOrDefault
        Dim answerSource As Bibliography.Source = GetElementsByTagName(Of Bibliography.Source)(AnswerDocument.Document.MainDocumentPart.CustomXmlParts.FirstOrDefault, "b:Source").FirstOrDefault
        If workSource Is Nothing Then Return False
        If Not answerSource.SourceType.Text.Equals(workSource.SourceType.Text) Then Return False
        Dim workAuthor = workSource.AuthorList.Author
        If workAuthor Is Nothing Then Return False
        Dim answerAuthor = answerSource.AuthorList.Author
        ' The whole author element's InnerText is compared, so every name part, joined together,
        ' must agree.
        If Not answerAuthor.InnerText.Equals(workAuthor.InnerText) Then Return False
        If Not answerSource.Publisher.Text.Equals(workSource.Publisher.Text) Then Return False

        Return True
    End Function

    Private Function GetElementsByTagName(Of T)(openXmlPart As Packaging.OpenXmlPart, tagName As String) As List(Of T)
        If openXmlPart Is Nothing Then Throw New ArgumentNullException
        If String.IsNullOrEmpty(tagName) Then Throw New ArgumentNullException
        'パートの中身を取り出してロードする
        Dim xmlDocument As New XmlDocument
        ' With no resolver, external resources referenced by the XML are not fetched during Load.
        xmlDocument.XmlResolver = Nothing
        xmlDocument.Load(openXmlPart.GetStream)
        '指定されたタグを探す
        Dim elements As New List(Of T)
        ' The match is on the qualified name, so sources written with a prefix other than b are
        ' not found.
        Dim xmlNodeList As XmlNodeList = xmlDocument.GetElementsByTagName(tagName)
        ' T must have a public constructor taking one String, which receives the element's outer
        ' XML. Otherwise ctor is Nothing and the Invoke call fails.
        Dim ctor = GetType(T).GetConstructor(New List(Of Type) From {GetType(String)}.ToArray)
        For index As Integer = 0 To xmlNodeList.Count - 1
            Dim xmlNode As XmlNode = xmlNodeList(index)
            elements.Add(ctor.Invoke(New List(Of Object) From {xmlNode.OuterXml}.ToArray))
        Next

        Return elements
    End Function

End Class
