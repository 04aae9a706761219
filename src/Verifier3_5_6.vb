' Passes only when the document's core properties carry no author and no last-modified-by text.
' GetFirstInnerTextByTagName loads the core properties part into an XmlDocument and returns the
' first matching element's text, or an empty string. VerifyInnerMistake reports True whenever the
' main part has a custom XML part.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core

Imports System.Xml

Public Class Verifier3_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        '作成者の解除
        '作成者のxmlのタグを探す  存在すればデータ有とする
        '前提として作成者の変更はdc:creatorのタグに格納される
        Dim corePart As CoreFilePropertiesPart = WorkDocument.Document.CoreFilePropertiesPart
        ' An element present but empty counts as cleared, the same as no element.
        Dim workCreator As String = GetFirstInnerTextByTagName(corePart, "dc:creator")
        If (Not String.IsNullOrEmpty(workCreator)) Then
            Return False
        End If

        Dim workLastModifiedBy As String = GetFirstInnerTextByTagName(corePart, "cp:lastModifiedBy")
        If (Not String.IsNullOrEmpty(workLastModifiedBy)) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        'カスタム XML データパートがある = 複製である
        Dim customXmlPart As CustomXmlPart = WorkDocument.Document.MainDocumentPart.CustomXmlParts.DefaultIfEmpty.FirstOrDefault
        If (customXmlPart Is Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 指定されたタグ名で複数のタグが見つかった場合、最も階層の浅いタグを返す
    ''' </summary>
    ''' <param name="openXmlPart"></param>
    ''' <param name="tagName"></param>
    ''' <returns></returns>
    Private Function GetFirstInnerTextByTagName(ByVal openXmlPart As OpenXmlPart, ByVal tagName As String) As String
        ' Throws when the document has no core properties part.
        If (openXmlPart Is Nothing) Then
            Throw New ArgumentNullException
        End If
        If (String.IsNullOrEmpty(tagName)) Then
            Throw New ArgumentNullException
        End If

        Dim xmlDoc As New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(openXmlPart.GetStream)

        ' Matches the prefixed name in document order; the loop returns on its first pass.
        Dim nodeList As XmlNodeList = xmlDoc.GetElementsByTagName(tagName)
        For index As Integer = 0 To nodeList.Count - 1
            Dim rtnNode As XmlNode = nodeList(index)
            Return rtnNode.InnerText
        Next
        Return String.Empty
    End Function

End Class
