' Compares the work document's table with the answer document's table, each found by a cell whose
' text exactly equals TargetTableText. Rows and cells are paired by position. Any difference in
' shape, merge span, vertical alignment, first justification or cell text returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_3_2
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const TargetTableText As String = "世界遺産の種類"

	Protected Overrides Function VerifyInner() As Boolean
		' Only the first matching table is used. The marker must sit whole in a single Text
		' element, so text split across several runs does not match.
		Dim TargetTable As Table = Me.WorkDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
		Dim AnswerTable As Table = Me.AnswerDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
		Dim TargetTableisRow As IEnumerable(Of TableRow) = TargetTable.Elements(Of TableRow)()
		Dim AnswerTableisRow As IEnumerable(Of TableRow) = AnswerTable.Elements(Of TableRow)()

		' Equal row counts are checked before the loop, so AnswerTableisRow(idx) stays in range.
		If TargetTableisRow.Count <> AnswerTableisRow.Count Then Return False
		For idx As Integer = 0 To TargetTableisRow.Count - 1
			Dim TargetRow As TableRow = TargetTableisRow(idx)
			Dim AnswerRow As TableRow = AnswerTableisRow(idx)
			Dim TargetTableisCell As IEnumerable(Of TableCell) = TargetRow.Elements(Of TableCell)()
			Dim AnswerTableisCell As IEnumerable(Of TableCell) = AnswerRow.Elements(Of TableCell)()
			' Cells are paired by position, so a row of 3 cells against a row of 4 fails here.
			If TargetTableisCell.Count <> AnswerTableisCell.Count Then Return False
			For cidx As Integer = 0 To TargetTableisCell.Count - 1
				Dim TargetCell As TableCell = TargetTableisCell(cidx)
				Dim AnswerCell As TableCell = AnswerTableisCell(cidx)
				' A cell that has properties on only one side fails. When both cells lack
				' properties, Continue For skips every later check for that cell, including its
				' text.
				If (TargetCell.TableCellProperties Is Nothing) Xor (AnswerCell.TableCellProperties Is Nothing) Then
					Return False
				ElseIf TargetCell.TableCellProperties Is Nothing And AnswerCell.TableCellProperties Is Nothing Then
					'どちらの書式も有りえない場合
					Continue For
				End If

				' If the answer cell spans 2 columns and the work cell has no GridSpan, the Xor
				' fails. When both cells have a GridSpan, the values must be equal.
				If (TargetCell.TableCellProperties.GridSpan Is Nothing) Xor (AnswerCell.TableCellProperties.GridSpan Is Nothing) Then
					Return False
				ElseIf TargetCell.TableCellProperties.GridSpan Is Nothing And AnswerCell.TableCellProperties.GridSpan Is Nothing Then
					'どちらの書式もセル結合は存在よい
				Else
					If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(TargetCell.TableCellProperties.GridSpan.Val, AnswerCell.TableCellProperties.GridSpan.Val, Nothing) Then
						Return False
					End If
				End If

				If (TargetCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Xor (AnswerCell.TableCellProperties.TableCellVerticalAlignment Is Nothing) Then
					Return False
				ElseIf TargetCell.TableCellProperties.TableCellVerticalAlignment Is Nothing And AnswerCell.TableCellProperties.TableCellVerticalAlignment Is Nothing Then
					'どちらの書式もセル結合は存在よい
				Else
					If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TableVerticalAlignmentValues))(TargetCell.TableCellProperties.TableCellVerticalAlignment.Val, AnswerCell.TableCellProperties.TableCellVerticalAlignment.Val, Nothing) Then
						Return False
					End If
				End If

				' Only the first Justification under the cell is compared, so alignment of later
				' paragraphs in the cell goes unchecked.
				Dim TargetParaProperty As Justification = TargetCell.Descendants(Of Justification)().FirstOrDefault
				Dim AnswerParaProperty As Justification = AnswerCell.Descendants(Of Justification)().FirstOrDefault
				If (TargetParaProperty Is Nothing) Xor (AnswerParaProperty Is Nothing) Then
					Return False
				ElseIf TargetParaProperty IsNot Nothing AndAlso AnswerParaProperty IsNot Nothing Then
					If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of JustificationValues))(TargetParaProperty.Val, AnswerParaProperty.Val, Nothing) Then
						Return False
					End If
				End If

				' Compares the text of all runs in the cell exactly, with no trimming.
				If Not TargetCell.InnerText.Equals(AnswerCell.InnerText) Then Return False
			Next
		Next

		Return True
	End Function
End Class
