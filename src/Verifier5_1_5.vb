' Verifies a table in the work document by comparing it cell by cell with the matching table in
' the answer document. Both tables are found by a Text element equal to the target sentence. Row
' counts, cell counts per row, and each cell's span, vertical alignment, first justification and
' inner text must then agree. The first difference returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 表作成
''' </summary>
Public Class Verifier5_1_5
	Inherits AbstractWordprocessingDocumentVerifier

#Region "Constant/ReadOnly"
	Private Const TargetTableText As String = "Word、Excelの基礎から活用までを実習し、ビジネスで役立つ文書作成とデータ活用方法を学びます。"
#End Region

#Region "Method"
	''' <summary>
	''' 検証処理を実行する
	''' </summary>
	''' <returns>あっていればTrue</returns>
	Protected Overrides Function VerifyInner() As Boolean
           ' The sentence must sit in a single Text element; if it is split across runs, the table
           ' is not found.
           Dim workTable = Me.WorkDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
           Dim ansTable = Me.AnswerDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
           If workTable Is Nothing Then Return False

           Dim workTableRows = workTable.Elements(Of TableRow)()
           Dim ansTableRows = ansTable.Elements(Of TableRow)()

           ' Equal row counts let one index i address both row sequences.
           If workTableRows.Count <> ansTableRows.Count Then Return False

           For i As Integer = 0 To workTableRows.Count - 1
               Dim workRow = workTableRows(i)
               Dim AnsRow = ansTableRows(i)

               Dim workCells = workRow.Elements(Of TableCell)
               Dim ansCells = AnsRow.Elements(Of TableCell)

               If workCells.Count <> ansCells.Count Then Return False
               For j As Integer = 0 To workCells.Count - 1
                   Dim workCell = workCells.ElementAtOrDefault(j)
                   Dim ansCell = ansCells(j)

                   ' Properties present on only one side fail; when both cells lack them, the
                   ' remaining checks for that cell, including its text, are skipped.
                   If (workCell.TableCellProperties Is Nothing) <> (ansCell.TableCellProperties Is Nothing) Then Return False
                   If workCell.TableCellProperties Is Nothing And ansCell.TableCellProperties Is Nothing Then Continue For

                   ' GridSpan is the number of grid columns a cell covers, so a cell spanning 2
                   ' only matches an answer cell with span 2; absence on both sides passes.
                   If (workCell.TableCellProperties.GridSpan Is Nothing) <> (ansCell.TableCellProperties.GridSpan Is Nothing) Then Return False
                   If workCell.TableCellProperties.GridSpan Is Nothing And ansCell.TableCellProperties.GridSpan Is Nothing Then
                   Else
                       If Not IsSameVal_OpenXmlSimpleType(workCell.TableCellProperties.GridSpan.Val, ansCell.TableCellProperties.GridSpan.Val) Then Return False
                   End If

                   ' Vertical alignment follows the same rule: presence must agree, and values are
                   ' compared only when both exist.
                   If (workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) <> (ansCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Then Return False
                   If workCell.TableCellProperties.TableCellVerticalAlignment Is Nothing And ansCell.TableCellProperties.TableCellVerticalAlignment Is Nothing Then
                   Else
                       If Not IsSameVal_OpenXmlSimpleType(workCell.TableCellProperties.TableCellVerticalAlignment.Val, ansCell.TableCellProperties.TableCellVerticalAlignment.Val) Then Return False
                   End If

                   ' Only the first Justification anywhere in the cell is compared, so later
                   ' paragraphs in the same cell are not checked.
                   Dim workJust = workCell.Descendants(Of Justification).FirstOrDefault
                   Dim ansJust = ansCell.Descendants(Of Justification).FirstOrDefault

                   If (workJust Is Nothing) <> (ansJust Is Nothing) Then Return False
                   If workJust IsNot Nothing AndAlso ansJust IsNot Nothing Then
                       If Not IsSameVal_OpenXmlSimpleType(workJust.Val, ansJust.Val) Then Return False
                   End If

                   ' InnerText joins all text in the cell, so wording and order must match
                   ' exactly, with no trimming.
                   If Not workCell.InnerText.Equals(ansCell.InnerText) Then Return False

               Next

           Next

           Return True

	End Function
#End Region
End Class
