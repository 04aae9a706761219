' Grades a task on the first table of the work document by matching it to the first table of the
' answer document row by row and cell by cell. Both verification paths require each work cell to
' carry a width element whose Type equals the answer cell's; the width amount itself is never
' compared. VerifyInner also demands equal row counts and identical cell text, while
' VerifyRealInner drops the text check and loops over the answer's rows only.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing


''' <summary>
''' 【ドキュメント1.3-2】Verifierクラス
''' 問題で指示のあった表の列幅指定答え合わせクラス
''' </summary>
Public Class Verifier1_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' The work document must contain at least one table; only index 0 of each document is used
        ' afterwards.
        If WorkDocument.GetTables().Count() = 0 Then Return False
        Dim workTable As Table = WorkDocument.GetTables().ElementAtOrDefault(0)
        Dim ansTable As Table = AnswerDocument.GetTables().ElementAtOrDefault(0)

        Dim workRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        Dim ansRows As IEnumerable(Of TableRow) = ansTable.Elements(Of TableRow)()
        ' Equal row counts ensure that ElementAtOrDefault below returns a work row for every index
        ' the loop reaches.
        If workRows.Count() <> ansRows.Count() Then Return False
        For iRow As Integer = 0 To ansRows.Count() - 1
            Dim workRow As TableRow = workRows.ElementAtOrDefault(iRow)
            Dim ansRow As TableRow = ansRows.ElementAtOrDefault(iRow)
            Dim workCells As IEnumerable(Of TableCell) = workRow.Elements(Of TableCell)()
            Dim ansCells As IEnumerable(Of TableCell) = ansRow.Elements(Of TableCell)()
            ' Merged or split cells change the cell count, so a different layout fails even when
            ' the widths would match.
            If workCells.Count() <> ansCells.Count() Then Return False
            For iCell As Integer = 0 To ansCells.Count - 1
                Dim workCell As TableCell = workCells.ElementAtOrDefault(iCell)
                Dim ansCell As TableCell = ansCells.ElementAtOrDefault(iCell)
                ' InnerText joins all text in the cell and String.Equals compares ordinally, so a
                ' single character or case difference fails.
                If Not ansCell.InnerText.Equals(workCell.InnerText) Then Return False

                Dim workCellProp As TableCellProperties = workCell.TableCellProperties
                If workCellProp Is Nothing Then Return False
                Dim ansCellProp As TableCellProperties = ansCell.TableCellProperties
                Dim workCellW As TableCellWidth = workCellProp.TableCellWidth
                If workCellW Is Nothing Then Return False
                Dim ansCellW As TableCellWidth = ansCellProp.TableCellWidth

                ' Only the width Type is compared; two cells of different widths that use the same
                ' Type pass.
                If Not IsSameVal_OpenXmlSimpleType(workCellW.Type, ansCellW.Type) Then Return False
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Same width-type check as VerifyInner, but without the cell-text comparison; rows beyond the
    ''' answer's are not read.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean
        Dim workTable As Table = WorkDocument.GetTables().FirstOrDefault()
        If workTable Is Nothing Then Return False
        Dim ansTable As Table = AnswerDocument.GetTables().FirstOrDefault()

        Dim workRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        Dim ansRows As IEnumerable(Of TableRow) = ansTable.Elements(Of TableRow)()
        ' Row counts are not compared first; if the work table is shorter, e.g. answer 3 rows and
        ' work 2, the lookup at index 2 returns Nothing and the next check returns False.
        For iRow As Integer = 0 To ansRows.Count() - 1
            Dim workRow As TableRow = workRows.ElementAtOrDefault(iRow)
            If workRow Is Nothing Then Return False
            Dim ansRow As TableRow = ansRows.ElementAtOrDefault(iRow)
            Dim workCells As IEnumerable(Of TableCell) = workRow.Elements(Of TableCell)()
            Dim ansCells As IEnumerable(Of TableCell) = ansRow.Elements(Of TableCell)()
            ' Cell counts per row must still match exactly.
            If workCells.Count() <> ansCells.Count() Then Return False
            For iCell As Integer = 0 To ansCells.Count - 1
                Dim workCell As TableCell = workCells.ElementAtOrDefault(iCell)
                Dim ansCell As TableCell = ansCells.ElementAtOrDefault(iCell)
                Dim workCellProp As TableCellProperties = workCell.TableCellProperties
                If workCellProp Is Nothing Then Return False
                Dim ansCellProp As TableCellProperties = ansCell.TableCellProperties

                Dim workCellW As TableCellWidth = workCellProp.TableCellWidth
                If workCellW Is Nothing Then Return False
                Dim ansCellW As TableCellWidth = ansCellProp.TableCellWidth

                If Not IsSameVal_OpenXmlSimpleType(workCellW.Type, ansCellW.Type) Then Return False
            Next
        Next

        Return True
    End Function
End Class
