' Checks that the worked document's table, found by the text "8.4", matches the answer document's
' table in layout and content. Both tables are walked in step: grid column widths first, then rows
' and cells by position, comparing cell span, vertical alignment, first justification and text.
' Any count or presence mismatch returns False. True means every pair matched.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetTableText As String = "8.4"
    Protected Overrides Function VerifyInner() As Boolean
        ' The chosen table is the first where some single Text element exactly equals TargetText.
        ' Text split across runs, or surrounded by other words in the same element, does not
        ' match.
        Dim workTable As Table = WorkDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
        Dim answerTable As Table = AnswerDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
        If workTable Is Nothing Then Return False
        ' Grid columns are paired by position. A table whose columns are widened and narrowed
        ' differently fails even if the total width is the same.
        Dim workGridColumns = workTable.Descendants(Of GridColumn)
        Dim answerGridColumns = answerTable.Descendants(Of GridColumn)
        If workGridColumns.Count <> answerGridColumns.Count Then Return False
        For columnIndex As Integer = 0 To workGridColumns.Count - 1
            Dim workGridColumn = workGridColumns(columnIndex)
            Dim answerGridColumn = answerGridColumns(columnIndex)
            If Not IsSameVal_OpenXmlSimpleType(workGridColumn.Width, answerGridColumn.Width, Nothing) Then Return False
        Next
        ' Elements rather than Descendants takes only this table's own rows, so rows of a nested
        ' table are not counted.
        Dim workRows = workTable.Elements(Of TableRow)()
        Dim answerRows = answerTable.Elements(Of TableRow)()
        If workRows.Count <> answerRows.Count Then Return False
        For rowIndex As Integer = 0 To workRows.Count - 1
            Dim workRow = workRows(rowIndex)
            Dim answerRow = answerRows(rowIndex)
            Dim workCells = workRow.Elements(Of TableCell)()
            Dim answerCells = answerRow.Elements(Of TableCell)()
            If workCells.Count <> answerCells.Count Then Return False
            For cellIndex As Integer = 0 To workCells.Count - 1
                Dim workCell = workCells(cellIndex)
                Dim answerCell = answerCells(cellIndex)
                If (workCell.TableCellProperties Is Nothing) Xor (answerCell.TableCellProperties Is Nothing) Then Return False
                ' When neither cell has properties, the remaining checks for this pair are
                ' skipped, including the text comparison.
                If (workCell.TableCellProperties Is Nothing) And (answerCell.TableCellProperties Is Nothing) Then Continue For
                If (workCell.TableCellProperties.GridSpan Is Nothing) Xor (answerCell.TableCellProperties.GridSpan Is Nothing) Then Return False
                ' Span values are compared only when both cells declare one. Both absent counts as
                ' equal.
                If Not ((workCell.TableCellProperties.GridSpan Is Nothing) And (answerCell.TableCellProperties.GridSpan Is Nothing)) Then
                    If Not IsSameVal_OpenXmlSimpleType(workCell.TableCellProperties.GridSpan.Val, answerCell.TableCellProperties.GridSpan.Val, Nothing) Then Return False
                End If
                If (workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Xor (answerCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Then Return False
                If Not ((workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) And (answerCell.TableCellProperties.TableCellVerticalAlignment Is Nothing)) Then
                    If Not IsSameVal_OpenXmlSimpleType(workCell.TableCellProperties.TableCellVerticalAlignment.Val, answerCell.TableCellProperties.TableCellVerticalAlignment.Val, Nothing) Then Return False
                End If
                ' Only the first Justification found anywhere in the cell is compared, so the
                ' alignment of later paragraphs in the cell is not checked.
                Dim workJustification = workCell.Descendants(Of Justification).FirstOrDefault
                Dim answerJustification = answerCell.Descendants(Of Justification).FirstOrDefault
                If (workJustification Is Nothing) Xor (answerJustification Is Nothing) Then Return False
                If (Not (workJustification Is Nothing)) AndAlso (Not (answerJustification Is Nothing)) AndAlso Not IsSameVal_OpenXmlSimpleType(workJustification.Val, answerJustification.Val, Nothing) Then Return False
                ' InnerText joins all text in the cell, and Equals compares ordinally, so spacing
                ' and case must match exactly.
                If Not workCell.InnerText.Equals(answerCell.InnerText) Then Return False
            Next
        Next

        Return True
    End Function

End Class
