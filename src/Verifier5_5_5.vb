' Checks one exercise result in two steps. First, the editing-mark display settings read through
' Word2013Registry must hold fixed values. Then the table in the work document that contains
' TargetTableText must match the same table in the answer document, cell by cell. VerifyInner runs
' the settings check first, so the tables are not read at all when a setting is wrong. The table
' comparison looks only at row and cell structure and text, never at formatting.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Matched against whole Text elements with Equals, so a table whose sentence is split across
    ''' several runs is not found.
    ''' </summary>
    Private Const TargetTableText = "日本国内で日常的に一番親しまれているお茶の種類です。"

    Protected Overrides Function VerifyInner() As Boolean
        If Not HasCheckedEditMarks() Then Return False
        ' 操作チェック
        Dim wrkTbl = WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(e) e.Text.Equals(TargetTableText)).Count > 0)
        Dim ansTbl = AnswerDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(e) e.Text.Equals(TargetTableText)).Count > 0)

        If wrkTbl Is Nothing Then Return False
        If Not IsSameTableString(wrkTbl, ansTbl) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Every flag must be 0 except ShowHiddenText, which must be 1; the first setting that differs
    ''' returns False without reading the rest.
    ''' </summary>
    Private Function HasCheckedEditMarks() As Boolean

        '編集記号のタブ文字(→) 
        Dim showTabs = Word2013Registry(Of Integer).ShowTabs.GetRegistoryInfo
        If showTabs.Value <> 0 Then Return False
        '編集記号のスペース(・) 
        Dim showSpaces = Word2013Registry(Of Integer).ShowSpaces.GetRegistoryInfo
        If showSpaces.Value <> 0 Then Return False
        '編集記号の段落(¶) 
        Dim showParaMarks = Word2013Registry(Of Integer).ShowParaMarks.GetRegistoryInfo
        If showParaMarks.Value <> 0 Then Return False
        '編集記号の隠し文字(点線) 
        Dim showHiddenText = Word2013Registry(Of Integer).ShowHiddenText.GetRegistoryInfo
        If showHiddenText.Value <> 1 Then Return False

        '編集記号の省略可能なハイフン(¬) 
        Dim showCondHyphens = Word2013Registry(Of Integer).ShowCondHyphens.GetRegistoryInfo
        If showCondHyphens.Value <> 0 Then Return False
        '編集記号のアンカー記号(⚓) 
        Dim showAnchors = Word2013Registry(Of Integer).ShowAnchors.GetRegistoryInfo
        If showAnchors.Value <> 0 Then Return False

        '編集記号の任意指定の境界(¬) 
        Dim showOptBreaks = Word2013Registry(Of Integer).ShowOptBreaks.GetRegistoryInfo
        If showOptBreaks.Value <> 0 Then Return False

        '書式記号の表示
        Dim showAllFormatting = Word2013Registry(Of Integer).ShowAllFormatting.GetRegistoryInfo
        If showAllFormatting.Value <> 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Rows and cells are matched by position, so an inserted, deleted or merged cell changes a
    ''' count and fails. Cell text is built by joining all Text descendants, so run boundaries do
    ''' not matter: runs "ab" and "c" give "abc", which equals a single run "abc".
    ''' </summary>
    Private Function IsSameTableString(worktable As Table, answertable As Table) As Boolean
        Dim wrkRows = worktable.Elements(Of TableRow)
        Dim ansRows = answertable.Elements(Of TableRow)

        '行数チェック
        If wrkRows.Count <> ansRows.Count Then Return False

        For rCnt As Integer = 0 To wrkRows.Count - 1

            Dim wrkRow = wrkRows(rCnt)
            Dim ansRow = ansRows(rCnt)

            Dim wrkCells = wrkRow.Elements(Of TableCell)
            Dim ansCells = ansRow.Elements(Of TableCell)

            If wrkCells.Count <> ansCells.Count Then Return False

            For cCnt As Integer = 0 To wrkCells.Count - 1

                Dim wrkCell = wrkCells(cCnt)
                Dim ansCell = ansCells(cCnt)

                Dim wrkTxts = wrkCell.Descendants(Of Text)
                Dim wrkText = New System.Text.StringBuilder
                For Each txt In wrkTxts
                    wrkText.Append(txt.Text)
                Next

                Dim ansTxts = ansCell.Descendants(Of Text)
                Dim ansText = New System.Text.StringBuilder
                For Each txt In ansTxts
                    ansText.Append(txt.Text)
                Next
                If Not wrkText.ToString().Equals(ansText.ToString()) Then Return False

            Next
        Next

        Return True

    End Function

End Class
