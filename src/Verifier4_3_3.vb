Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Compares the table that holds TargetText in the work document with the one in the answer
''' document, cell by cell, by plain text only.
''' </summary>
Public Class Verifier4_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' This string picks out the table in both documents; only a Text element equal to it in full
    ''' counts as a match.
    ''' </summary>
    Private Const TargetText As String = "ソーヴィニヨン・ブラン種"

    Public Sub New()

    End Sub

    Protected Overloads Overrides Function VerifyInner() As Boolean
        ' A table matches only if one single Text element equals the target exactly. If the word
        ' is split across runs, that table is not found.
        Dim worktable As Table = WorkDocument.GetTables.FirstOrDefault(
            Function(t As Table)
                Return t.Descendants(Of Text)().Where(
                    Function(te As Text)
                        Return te.Text.Equals(TargetText)
                    End Function).Count > 0
            End Function)
        If worktable Is Nothing Then
            Return False
        End If

        ' The answer table is chosen by the same rule: the first table with a Text element equal
        ' to TargetText.
        Dim answerTable As Table = AnswerDocument.GetTables.Where(
            Function(t As Table)
                Return t.Descendants(Of Text)().Where(
                    Function(te As Text)
                        Return te.Text.Equals(TargetText)
                    End Function).Count > 0
            End Function).FirstOrDefault

        If Not IsSameTableString(worktable, answerTable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True only if both tables have the same row count and, row by row, the same cell
    ''' count and the same joined cell text. The tables' formatting and properties are never
    ''' compared.
    ''' </summary>
    Private Function IsSameTableString(worktable As Table, answertable As Table) As Boolean
        Dim workRows As IEnumerable(Of TableRow) = worktable.Elements(Of TableRow)
        Dim answerRows As IEnumerable(Of TableRow) = answertable.Elements(Of TableRow)

        ' 行数
        If Not workRows.Count() = answerRows.Count() Then
            Return False
        End If

        ' Rows are paired by position, so the same rows in a different order fail.
        For i As Integer = 0 To workRows.Count() - 1

            Dim workRow As TableRow = workRows(i)
            Dim answerRow As TableRow = answerRows(i)

            Dim workCells As IEnumerable(Of TableCell) = workRow.Elements(Of TableCell)
            Dim answerCells As IEnumerable(Of TableCell) = answerRow.Elements(Of TableCell)

            ' 列数
            If Not workCells.Count = answerCells.Count Then
                Return False
            End If
            ' Cells are paired by position within each row, so a cell moved to another column
            ' fails even if all texts are present.
            For j As Integer = 0 To workCells.Count - 1

                Dim workCell As TableCell = workCells(j)
                Dim answerCell As TableCell = answerCells(j)

                ' 文字列
                Dim workTexts As IEnumerable(Of Text) = workCell.Descendants(Of Text)()
                ' All Text descendants of the cell are joined with no separator. For example, runs
                ' "ソーヴィ" and "ニヨン" give "ソーヴィニヨン", and paragraphs "A" and "B" give "AB", the same
                ' as one run "AB". So split runs do not matter here, unlike in the table lookup.
                Dim workSb As New StringBuilder
                For Each workText As Text In workTexts
                    workSb.Append(workText.Text)
                Next

                Dim answerTexts As IEnumerable(Of Text) = answerCell.Descendants(Of Text)()
                Dim answerSb As New StringBuilder
                For Each answerText As Text In answerTexts
                    answerSb.Append(answerText.Text)
                Next

                ' String.Equals is ordinal and case-sensitive, so any difference in width or
                ' spacing fails.
                If Not workSb.ToString().Equals(answerSb.ToString()) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

End Class
