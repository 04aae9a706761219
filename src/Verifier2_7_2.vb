' Verifies a frame such as a drop cap. GetFrameProperties finds, in each document, the paragraph
' whose whole text equals MeanText and returns its FrameProperties. VerifyInner compares the line
' count, the drop-cap kind and, when the learner set one, the horizontal spacing.
Imports DocumentFormat
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_2
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Matched against the entire paragraph text, not as a substring.
    ''' </summary>
    Public Const MeanText As String = "私"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workProperties = GetFrameProperties(WorkDocument, MeanText)
        If workProperties Is Nothing Then Return False
        Dim answerProperties = GetFrameProperties(AnswerDocument, MeanText)

        If Not IsSameVal_OpenXmlSimpleType(Of OpenXml.Int32Value)(workProperties.Lines, answerProperties.Lines) Then Return False

        If Not IsSameVal_OpenXmlSimpleType(Of OpenXml.EnumValue(Of OpenXml.Wordprocessing.DropCapLocationValues))(workProperties.DropCap, answerProperties.DropCap) Then Return False

        ' HorizontalSpace is checked only when the learner document sets it, so leaving it unset
        ' never fails.
        If workProperties.HorizontalSpace IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(Of OpenXml.StringValue)(workProperties.HorizontalSpace, answerProperties.HorizontalSpace) Then Return False
        End If

        Return True
    End Function

    Private Function GetFrameProperties(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, ByVal targetText As String) As OpenXml.Wordprocessing.FrameProperties
        ' Uses the first matching paragraph. It returns Nothing when no paragraph matches or when
        ' that paragraph has no properties; otherwise it returns the FrameProperties, which may be
        ' Nothing.
        Dim paragraph As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument.ParagraphWrapper = document.Paragraphs.Where(Function(p) targetText.Equals(p.Text)).FirstOrDefault
        If paragraph Is Nothing Then Return Nothing
        Dim paragraphProperties = paragraph.ParagraphProperties
        If paragraphProperties Is Nothing Then Return Nothing
        Return paragraphProperties.FrameProperties
    End Function

End Class
