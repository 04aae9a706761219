' Checks that the paragraph after each of two headings has the same paragraph style, and the same
' run style on its paragraph mark, in the work and answer documents. VerifyInner makes this
' comparison heading by heading and stops at the first difference. VerifyInnerMistake scans the
' whole work document for uses of the two styles outside those paragraphs.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 斜体のスタイルを段落と文字列に適用
''' </summary>
Public Class Verifier1_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "Emphasis"
    Private Const TargetStyleNameJa As String = "強調斜体"
    Private Shared ReadOnly TargetTexts As New List(Of String)({"猫の習性", "猫の身体"})


    Protected Overrides Function VerifyInner() As Boolean

        For Each targetText In TargetTexts
            ' The paragraph following the located heading is the one compared; the heading's own
            ' style plays no part.
            Dim paraWork As Paragraph = Me.WorkDocument.GetParagraph(targetText, False, False, True).NextSibling(Of Paragraph)
            Dim paraAnswer As Paragraph = Me.AnswerDocument.GetParagraph(targetText, False, False, True).NextSibling(Of Paragraph)

            Dim paraStyleWork As String = Me.WorkDocument.GetStyleName(paraWork)
            Dim paraStyleAnswer As String = Me.AnswerDocument.GetStyleName(paraAnswer)

            If Not paraStyleWork.Equals(paraStyleAnswer) Then
                Return False
            End If

            ' The paragraph properties contain the paragraph mark's run properties, so this reads
            ' the character style applied to the mark, not to the text runs.
            Dim runStylework As RunStyle = paraWork.ParagraphProperties.Descendants(Of RunStyle).FirstOrDefault()
            Dim runStyleNameWork As String = Me.WorkDocument.GetStyleName(runStylework)
            Dim runStyleAnswer As RunStyle = paraAnswer.ParagraphProperties.Descendants(Of RunStyle).FirstOrDefault()
            Dim runStyleNameAnswer As String = Me.AnswerDocument.GetStyleName(runStyleAnswer)

            If Not runStyleNameWork.Equals(runStyleNameAnswer) Then
                Return False
            End If

        Next

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        '段落に直接書式設定
        Dim targetStyle = Me.WorkDocument.GetStyleByName(TargetStyleName)

        Dim paragraphPropsList = Me.WorkDocument.Document.MainDocumentPart.Document.Descendants(Of ParagraphProperties).
            Where(Function(p) p.ParagraphStyleId IsNot Nothing AndAlso p.ParagraphStyleId.Val IsNot Nothing AndAlso p.ParagraphStyleId.Val.Value = targetStyle.StyleId.Value)
        For Each paragraphProps In paragraphPropsList
            Dim targetPara = paragraphProps.Parent
            ' A paragraph with the Emphasis style whose whole text is neither target text yields
            ' False.
            If Not TargetTexts.Contains(targetPara.InnerText) Then
                Return False
            End If
        Next


        '文字に書式設定
        Dim runTargetStyles = Me.WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles.Elements(Of Style).Where(Function(s) s.StyleName.Val.Value Like TargetStyleNameJa)

        For Each runTargetStyle In runTargetStyles
            Dim runPropList = Me.WorkDocument.Document.MainDocumentPart.Document.Descendants(Of RunProperties).Where(Function(r) r.RunStyle IsNot Nothing AndAlso r.RunStyle.Val IsNot Nothing AndAlso r.RunStyle.Val.Value = runTargetStyle.StyleId.Value)
            ' Any run in the main document that uses such a style yields False.
            If runPropList.Count > 0 Then
                Return False
            End If
        Next

        Return True

    End Function

End Class
