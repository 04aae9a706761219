' Checks the work document's tables against the answer. VerifyInner requires the same total number
' of tables and the same row count in the table containing TargetTableText. VerifyInnerMistake
' returns True when the table containing CheckTableText has the same row count in both documents.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier3_3_3
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const TargetTableText As String = "日本の自然遺産"
	Private Const CheckTableText As String = "世界遺産の種類"

	Protected Overrides Function VerifyInner() As Boolean
		Dim TargetTableList As IEnumerable(Of Table) = Me.WorkDocument.GetTables()
		Dim AnswerTableList As IEnumerable(Of Table) = Me.AnswerDocument.GetTables()

		' An extra or missing table fails here, before any rows are counted.
		If TargetTableList.Count <> AnswerTableList.Count Then Return False

		Dim TargetTable As Table = TargetTableList.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)
		Dim AnswerTable As Table = AnswerTableList.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(TargetTableText)).Count > 0)

		If TargetTable.Elements(Of TableRow).Count <> AnswerTable.Elements(Of TableRow).Count Then Return False

		Return True
	End Function

	Protected Overrides Function VerifyInnerMistake() As Boolean
		Dim TargetTable As Table = Me.WorkDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(CheckTableText)).Count > 0)
		Dim AnswerTable As Table = Me.AnswerDocument.GetTables.FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(u) u.Text.Equals(CheckTableText)).Count > 0)

		' Only row counts are compared, not the contents of the cells.
		Return (TargetTable.Elements(Of TableRow).Count = AnswerTable.Elements(Of TableRow).Count)
	End Function

End Class
