' Checks that the pasted table in the work document matches the answer table. It takes the first
' table of each document and compares its position among the body's children, its row count, each
' row's cell count, and then each cell's text. Formatting is not compared, and the first
' difference returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary> コピーの貼り付け </summary>
Public Class Verifier2_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "参加者氏名"

    Protected Overrides Function VerifyInner() As Boolean

        'テーブル数の比較
        If (WorkDocument.GetTables.Count > AnswerDocument.GetTables.Count) Then Return False
        ' The work document may have fewer tables than the answer but not more; only the first
        ' table of each is compared.
        Dim workTable = WorkDocument.GetTables().FirstOrDefault()
        Dim answerTable = AnswerDocument.GetTables().FirstOrDefault()
        If (workTable Is Nothing) Then Return False
        ' IndexOf counts every child of the body, including paragraphs, so the table must sit at
        ' the same position, for example as child 7 in both bodies.
        If (WorkDocument.Body.IndexOf(Of OpenXmlElement)(workTable) <> AnswerDocument.Body.IndexOf(Of OpenXmlElement)(answerTable)) Then Return False

        Dim workRows = workTable.Elements(Of TableRow).ToList()
        Dim answerRows = answerTable.Elements(Of TableRow).ToList()
        'テーブル行数の比較

        If (workRows.Count <> answerRows.Count) Then Return False

        ' Rows and cells are paired by position, so a merged or split cell changes a row's cell
        ' count and fails before any text is read.
        For rowIndex As Integer = 0 To workRows.Count - 1
            Dim workRow = workRows(rowIndex)
            Dim answerRow = answerRows(rowIndex)
            Dim workCells = workRow.Elements(Of TableCell)().ToList()
            Dim answerCells = answerRow.Elements(Of TableCell)().ToList()
            If (workCells.Count <> answerCells.Count) Then Return False
            For cellIndex As Integer = 0 To workCells.Count - 1
                Dim workCell = workCells(cellIndex)
                Dim answerCell = answerCells(cellIndex)
                If Not IsSameTableCellString(workCell, answerCell) Then Return False
            Next
        Next

        Return True
    End Function


    ''' <summary>
    ''' InnerText joins the text of all descendants with no separators, so text split differently
    ''' across runs still matches. The Equals comparison is ordinal and case-sensitive.
    ''' </summary>
    Private Function IsSameTableCellString(workTableCell As TableCell, answerTableCell As TableCell) As Boolean

        'セルの文字
        If (Not workTableCell.InnerText.Equals(answerTableCell.InnerText)) Then
            Return False
        End If

        Return True
    End Function
End Class
