' Checks that the second table of the work document has the same shape and text as the second
' table of the answer document. Row counts, per-row cell counts and each cell's text must all be
' equal; no table or cell formatting is compared.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 【ドキュメント1.3-3】Verifierクラス
''' これは列数と行数の確認
''' </summary>
Public Class Verifier1_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' Index 1 is the second table, so a work document with zero or one table fails here before
        ' any lookup.
        If WorkDocument.GetTables().Count() < 2 Then Return False
        Dim workTable As Table = WorkDocument.GetTables().ElementAtOrDefault(1)
        Dim ansTable As Table = AnswerDocument.GetTables().ElementAtOrDefault(1)

        Dim workRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        Dim ansRows As IEnumerable(Of TableRow) = ansTable.Elements(Of TableRow)()
        If workRows.Count() <> ansRows.Count() Then Return False
        For iRow As Integer = 0 To ansRows.Count() - 1
            Dim workRow As TableRow = workRows.ElementAtOrDefault(iRow)
            Dim ansRow As TableRow = ansRows.ElementAtOrDefault(iRow)
            Dim workCells As IEnumerable(Of TableCell) = workRow.Elements(Of TableCell)()
            Dim ansCells As IEnumerable(Of TableCell) = ansRow.Elements(Of TableCell)()
            If workCells.Count() <> ansCells.Count() Then Return False
            For iCell As Integer = 0 To ansCells.Count - 1
                Dim workCell As TableCell = workCells.ElementAtOrDefault(iCell)
                Dim ansCell As TableCell = ansCells.ElementAtOrDefault(iCell)
                ' Text is compared ordinally via InnerText, so spacing or case differences fail.
                If Not ansCell.InnerText.Equals(workCell.InnerText) Then Return False
           Next
        Next

        Return True
    End Function

End Class
