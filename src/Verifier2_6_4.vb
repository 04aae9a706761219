' Checks a learner's table formatting against an answer document. In each document it finds the
' table whose text contains TargetText, then pairs rows and cells by position. The check fails as
' soon as the row or cell counts differ, a cell's vertical alignment differs, or the first
' paragraph in a cell has a different justification. It returns True only when every paired cell
' passes.
Imports DocumentFormat
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Picks the table to grade by a substring match on its Text elements, and the first table that
    ''' contains it is used.
    ''' </summary>
    Private Const TargetText As String = "刺身盛や宴会料理に使う。"

    Protected Overrides Function VerifyInner() As Boolean
        '文字列「刺身盛や宴会料理に使う。」が含まれる表を取得する
        Dim workTable = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of OpenXml.Wordprocessing.Table)() _
                          .FirstOrDefault(Function(t) t.Descendants(Of OpenXml.Wordprocessing.Text)().FirstOrDefault(Function(k) k.Text.Contains(TargetText)) IsNot Nothing)
        ' A learner document without the table fails at once, before the answer document is
        ' searched.
        If workTable Is Nothing Then Return False

        Dim answerTable = AnswerDocument.Document.MainDocumentPart.Document.Descendants(Of OpenXml.Wordprocessing.Table)() _
                        .FirstOrDefault(Function(t) t.Descendants(Of OpenXml.Wordprocessing.Text)().FirstOrDefault(Function(k) k.Text.Contains(TargetText)) IsNot Nothing)

        Dim workRowList = workTable.Elements(Of OpenXml.Wordprocessing.TableRow)()
        Dim answerRowList = answerTable.Elements(Of OpenXml.Wordprocessing.TableRow)()
        ' Rows are paired by index, so a row count mismatch fails before any indexing.
        If workRowList.Count <> answerRowList.Count Then Return False
        For rowIndex As Integer = 0 To workTable.Elements(Of OpenXml.Wordprocessing.TableRow)().Count - 1
            Dim workRow As OpenXml.Wordprocessing.TableRow = workRowList(rowIndex)
            Dim answerRow As OpenXml.Wordprocessing.TableRow = answerRowList(rowIndex)
            Dim workCellList = workRow.Elements(Of OpenXml.Wordprocessing.TableCell)()
            Dim answerCellList = answerRow.Elements(Of OpenXml.Wordprocessing.TableCell)()
            If workCellList.Count <> answerCellList.Count Then Return False
            For cellIndex As Integer = 0 To workCellList.Count - 1
                Dim workCell As OpenXml.Wordprocessing.TableCell = workCellList(cellIndex)
                Dim answerCell As OpenXml.Wordprocessing.TableCell = answerCellList(cellIndex)

                ' The learner cell may lack TableCellProperties, and the null-conditional then
                ' gives Nothing instead of reading through a missing element.
                Dim workVerticalAlignment = workCell.TableCellProperties?.TableCellVerticalAlignment
                Dim answerVerticalAlignment = answerCell.TableCellProperties.TableCellVerticalAlignment

                ' When neither cell sets a vertical alignment, the whole cell is skipped, so its
                ' paragraph justification is not checked either.
                If workVerticalAlignment Is Nothing And answerVerticalAlignment Is Nothing Then Continue For

                If Not IsSameVal_OpenXmlSimpleType(workVerticalAlignment?.Val, answerVerticalAlignment?.Val) Then Return False

                ' Only the first paragraph anywhere in the cell is examined, including paragraphs
                ' nested deeper inside it.
                Dim workCellParagraph As OpenXml.Wordprocessing.Paragraph = workCell.Descendants(Of OpenXml.Wordprocessing.Paragraph)().FirstOrDefault
                Dim answerCellParagraph As OpenXml.Wordprocessing.Paragraph = answerCell.Descendants(Of OpenXml.Wordprocessing.Paragraph)().FirstOrDefault

                Dim workParagraphAlignment = workCellParagraph.ParagraphProperties?.Justification
                Dim answerParagraphAlignment = answerCellParagraph.ParagraphProperties?.Justification
                ' A justification present on only one side fails, and one absent on both passes.
                ' Only when both exist are their Val values compared.
                If (workParagraphAlignment Is Nothing) Xor (answerParagraphAlignment Is Nothing) Then Return False
                If workParagraphAlignment Is Nothing AndAlso answerParagraphAlignment Is Nothing Then Continue For
                If Not IsSameVal_OpenXmlSimpleType(workCellParagraph.ParagraphProperties.Justification.Val, answerCellParagraph.ParagraphProperties.Justification.Val) Then Return False
            Next
        Next
        Return True
    End Function

End Class
