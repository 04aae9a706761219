' Grades formatting around the paragraph that begins with MeanTextStart and the table containing
' TargetTableText. VerifyInner requires that paragraph to be right-aligned and italic without bold
' or underline. VerifyInnerMistake requires the paragraph before it to carry none of that
' formatting. It then compares the table alignment with the answer document and rejects right
' alignment or italic in the work table's first row.
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing


''' <summary>
''' 問33の検定。
''' </summary>
Public Class Verifier3_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "2016年12月現在"
    Private Const TargetTableText As String = "日本の文化遺産"

    Protected Overrides Function VerifyInner() As Boolean
        Dim meanParagraph = WorkDocument.GetParagraph(MeanTextStart, False, False, True)

        '右揃え
        If meanParagraph.ParagraphProperties.Justification.Val.Value <> JustificationValues.Right Then Return False


        '斜体ビット指定確認
        If meanParagraph.ParagraphProperties.ParagraphMarkRunProperties Is Nothing Then
            ' Without paragraph-mark run properties, every Run needs its own Italic and may carry
            ' neither Underline nor Bold. A paragraph with no runs passes.
            For Each run In meanParagraph.Elements(Of Run)()
                If run.RunProperties Is Nothing Then Return False
                If run.RunProperties.Italic Is Nothing Then Return False
                If Not (run.RunProperties.Underline Is Nothing) Then Return False
                If Not (run.RunProperties.Bold Is Nothing) Then Return False

            Next

        Else

            ' Every run must be italic in either case, which the later loop checks. This loop adds
            ' the run-level Bold and Underline ban only when the mark lacks Italic.
            If meanParagraph.ParagraphProperties.ParagraphMarkRunProperties.Elements(Of Italic).Count = 0 Then

                For Each run In meanParagraph.Elements(Of Run)()
                    If run.RunProperties Is Nothing Then Return False
                    If run.RunProperties.Italic Is Nothing Then Return False
                    If Not (run.RunProperties.Underline Is Nothing) Then Return False
                    If Not (run.RunProperties.Bold Is Nothing) Then Return False
                Next
            End If

            If meanParagraph.ParagraphProperties.ParagraphMarkRunProperties.Elements(Of Bold)().Count <> 0 Then Return False
            If meanParagraph.ParagraphProperties.ParagraphMarkRunProperties.Elements(Of Underline)().Count <> 0 Then Return False

            For Each run In meanParagraph.Elements(Of Run)
                If run.RunProperties Is Nothing Then Return False
                If run.RunProperties.Italic Is Nothing Then Return False
            Next

        End If

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' The preceding paragraph is found by position: one index before the located paragraph in
        ' GetParagraphs.
        Dim meanParagraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        Dim paragraphs = WorkDocument.GetParagraphs
        Dim idx = paragraphs.IndexOf(meanParagraph)
        Dim previousParagraph = paragraphs(idx - 1)

        If Not previousParagraph.ParagraphProperties?.Justification Is Nothing Then Return False
        If Not previousParagraph.ParagraphProperties?.ParagraphMarkRunProperties Is Nothing Then
            If previousParagraph.ParagraphProperties.ParagraphMarkRunProperties.Elements(Of Italic).Count > 0 Then Return False
        End If
        ' Runs without RunProperties are skipped because they hold no Italic element. Any run with
        ' Italic fails.
        For Each run In previousParagraph.Elements(Of Run)()
            If run.RunProperties Is Nothing Then
                Continue For
            Else
                If Not run.RunProperties.Italic Is Nothing Then Return False
            End If
        Next

        ' Each document uses the first table that has a Text element whose whole value equals
        ' TargetTableText.
        Dim workTable = WorkDocument.GetTables().FirstOrDefault _
            (Function(t) t.Descendants(Of Text)().Where _
                (Function(u) u.Text.Equals(TargetTableText)).Count _
                    > 0)

        Dim answerTable = AnswerDocument.GetTables().FirstOrDefault _
            (Function(t) t.Descendants(Of Text)().Where _
                (Function(u) u.Text.Equals(TargetTableText)).Count _
                    > 0)
        Dim workTableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim answerTableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault

        '表の配置
        If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableJustification.Val, answerTableProperties.TableJustification.Val) Then Return False

        '段落の配置設定
        Dim workTableRow = workTable.Elements(Of TableRow).FirstOrDefault()
        Dim answerTableRow = answerTable.Elements(Of TableRow).FirstOrDefault
        ' Row-level TableJustification absent on both rows matches, present on one only fails, and
        ' otherwise the values must agree.
        Dim workRowJustification = workTableRow.TableRowProperties?.Elements(Of TableJustification).FirstOrDefault()
        Dim answerRowJustification = answerTableRow.TableRowProperties?.Elements(Of TableJustification).FirstOrDefault
        If (workRowJustification Is Nothing) Xor (answerRowJustification Is Nothing) Then Return False
        If (workRowJustification Is Nothing) AndAlso (answerRowJustification Is Nothing) Then
        Else
            If Not IsSameVal_OpenXmlSimpleType(workRowJustification.Val, answerRowJustification.Val) Then Return False
        End If

        '段落の配置と Italic ビットの確認
        If workTableRow.Descendants(Of Justification).Where(Function(t) t.Val.Value = JustificationValues.Right).Count <> 0 Then Return False
        If workTableRow.Descendants(Of Italic).Count <> 0 Then Return False

        Return True
    End Function
End Class
