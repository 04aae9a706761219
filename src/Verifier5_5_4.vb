' Grades a table insertion. The work document must hold as many tables as the answer, and the
' first table among the heading paragraph's following siblings must match the answer's table cell
' by cell in text. IsSameTableString performs that comparison by concatenating every text element
' in each cell. VerifyInnerMistake checks placement instead, requiring a second paragraph to lie
' after that table in the body.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_4
    Inherits AbstractWordprocessingDocumentVerifier

#Region "定数、フィールド"

    Private Const BeforeParagraphText As String = "参考：都道府県別の摘採面積・生葉収穫量・荒茶生産量（上位12位まで）"
    Private Const AfterParagraphText As String = "お茶の効能"

#End Region

#Region "VerifyInner"

    Protected Overrides Function VerifyInner() As Boolean

        'Table数が一致していること
        If WorkDocument.GetTables().Count <> AnswerDocument.GetTables().Count Then Return False

        '段落の次に表を挿入していること
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(BeforeParagraphText, True, False, True)
        Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(BeforeParagraphText, True, False, True)
        If workParagraph Is Nothing Then Return False
        ' NextSibling of type Table skips intervening paragraphs, so the table need not follow the
        ' heading paragraph immediately.
        Dim workTable As Table = workParagraph.NextSibling(Of Table)()
        Dim answerTable As Table = answerParagraph.NextSibling(Of Table)()
        If workTable Is Nothing Then Return False
        If Not IsSameTableString(workTable, answerTable) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' 引数で指定されたTableが示す文字列が一致しているか返す関数
    ''' </summary>
    ''' <param name="worktable"></param>
    ''' <param name="answertable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsSameTableString(worktable As Table, answertable As Table) As Boolean

        ' Only direct row and cell children are compared, and a row or cell count mismatch fails
        ' before any text is read.
        Dim workTableRowList As IEnumerable(Of TableRow) = worktable.Elements(Of TableRow)()
        Dim answerTableRowList As IEnumerable(Of TableRow) = answertable.Elements(Of TableRow)()

        If workTableRowList.Count <> answerTableRowList.Count Then Return False

        For rowIndex As Integer = 0 To workTableRowList.Count() - 1
            Dim workTableRow As TableRow = workTableRowList(rowIndex)
            Dim answerTableRow As TableRow = answerTableRowList(rowIndex)
            Dim workTableCellList As IEnumerable(Of TableCell) = workTableRow.Elements(Of TableCell)()
            Dim answerTableCellList As IEnumerable(Of TableCell) = answerTableRow.Elements(Of TableCell)()
            If workTableCellList.Count <> answerTableCellList.Count Then Return False
            For columnsIndex As Integer = 0 To workTableCellList.Count - 1
                Dim workTableCell As TableCell = workTableCellList(columnsIndex)
                Dim answerTableCell As TableCell = answerTableCellList(columnsIndex)
                ' Text elements are joined with no separator, so text split across runs or
                ' paragraphs in a cell equals the same text in a single run. Line breaks within a
                ' cell are not distinguished.
                Dim workTextList As IEnumerable(Of Text) = workTableCell.Descendants(Of Text)()
                Dim workText As New System.Text.StringBuilder
                For Each t As Text In workTextList
                    workText.Append(t.Text)
                Next

                Dim answerTextList As IEnumerable(Of Text) = answerTableCell.Descendants(Of Text)()
                Dim answerText As New System.Text.StringBuilder
                For Each t As Text In answerTextList
                    answerText.Append(t.Text)
                Next

                ' An exact ordinal comparison, so formatting differences pass but any character
                ' difference fails.
                If Not workText.ToString().Equals(answerText.ToString()) Then Return False
            Next
        Next

        Return True

    End Function

#End Region

#Region "VerifyInnerMistake"

    Protected Overrides Function VerifyInnerMistake() As Boolean

        '表の配置が間違っていること
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(BeforeParagraphText, True, False, True)
        Dim workTable As Table = workParagraph.NextSibling(Of Table)()
        ' This lookup passes False as the second argument where the other lookups pass True.
        Dim workAfterParagraph As Paragraph = WorkDocument.GetParagraph(AfterParagraphText, False, False, True)
        Dim workTableIndex As Integer = WorkDocument.Body.IndexOf(workTable)
        Dim workAfterParagraphIndex As Integer = WorkDocument.Body.IndexOf(workAfterParagraph)
        ' Passes only when the following paragraph's body index is greater than the table's. For
        ' example, a table at index 20 with the paragraph at 22 passes, while the paragraph at 18
        ' fails.
        If workAfterParagraphIndex <= workTableIndex Then Return False

        Return True

    End Function

#End Region

End Class
