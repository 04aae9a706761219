' Passes when the content status in the core file properties matches the answer's. It gets there
' by loading each part's raw XML and taking the first element found by its prefixed tag name.
Imports System.Xml
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetTagName As String = "cp:contentStatus"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workPart = Me.WorkDocument.Document.CoreFilePropertiesPart
        Dim answerPart = Me.AnswerDocument.Document.CoreFilePropertiesPart

        Dim workValue As String = Me.GetFirstInnerTextByTagName(workPart, TargetTagName)
        Dim answerValue As String = Me.GetFirstInnerTextByTagName(answerPart, TargetTagName)

        If Not workValue.Equals(answerValue) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Throws ArgumentNullException for a missing part or an empty tag name, so a document without
    ''' a core properties part throws rather than returning False. GetElementsByTagName matches the
    ''' qualified name, so the lookup relies on the cp prefix. With no match it returns
    ''' String.Empty, which equals an answer that also lacks the element.
    ''' </summary>
    Private Function GetFirstInnerTextByTagName(openXmlPart As OpenXmlPart, tagName As String) As String
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If
        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        Dim doc = New XmlDocument()
        doc.Load(openXmlPart.GetStream())

        Dim nodeList As XmlNodeList = doc.GetElementsByTagName(tagName)
        For i As Integer = 0 To nodeList.Count - 1
            Dim node As XmlNode = nodeList(i)
            Return node.InnerText
        Next
        Return String.Empty
    End Function
End Class
