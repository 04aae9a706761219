' Checks the placement of the paragraph holding TargetText in the work document. VerifyInner
' requires its text to equal the answer's matching paragraph, and requires it to contain a
' SimpleField whose Instruction equals the answer's. It then compares positions among the body's
' children. The paragraph found by TargetBeforeText must not come after the target, and the table
' holding TargetTableText must not come before it.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier4_7_4
	Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

	''' <summary>
	''' TargetBeforeText and TargetTableText are searched only in the work document, for the order
	''' check.
	''' </summary>
	Dim TargetText As String = "屋内施設の種類"
	Dim TargetTableText As String = "スクリーン、ボード、演台、机、椅子、マイク、アンプ"
	Dim TargetBeforeText As String = "屋内施設"

	Protected Overrides Function VerifyInner() As Boolean


		'「屋内施設の種類」以降に同じテキストは存在しないとの前提
		Dim workDoc As Mos2016.Core.WordprocessingDocument = WorkDocument
		Dim answerDoc As Mos2016.Core.WordprocessingDocument = AnswerDocument

		Dim workParagraph As Paragraph = workDoc.GetParagraph(TargetText, True, False, True)
		Dim answerParagraph As Paragraph = answerDoc.GetParagraph(TargetText, True, False, True)

		'取得出来なかった場合はFalse
		If workParagraph Is Nothing Then
			Return False
		End If

		'テキストが異なればfalse
		If workParagraph.InnerText.Equals(answerParagraph.InnerText) = False Then
			Return False
		End If

		'目次TOC内に存在しないかのチェック
		Dim workSimpleField As SimpleField = workParagraph.Descendants(Of SimpleField)().FirstOrDefault()
		Dim answerSimpleField As SimpleField = answerParagraph.Descendants(Of SimpleField)().FirstOrDefault()

		'内包する目次TOCの取得が出来るかを確認
		If workSimpleField Is Nothing Then
			' Without a SimpleField in the work paragraph there is no instruction to compare, so
			' it fails.
			Return False
		End If

		'中身の起動コード(Instruction)が異なる場合は目次内に存在すると判定してfalse
		If IsSameVal_OpenXmlSimpleType(workSimpleField.Instruction, answerSimpleField.Instruction, Nothing) = False Then
			Return False
		End If

		'段落内の要素位置(index)を比較し順番が間違っていたら、falseとする
		'「屋内施設」以降となることを前提とする
		'Boday内の要素位置を確認するため、まず
		Dim workParagraphIndex As Integer = WorkDocument.Body.IndexOf(workParagraph)

		'スクリーン、ボード、演台、机、椅子、マイク、アンプ」を含むテーブルを取得
		Dim workTable As Table = workDoc.GetTables().FirstOrDefault(Function(t) (t.InnerText.Contains(TargetTableText)))
		'テーブルのBody上のインデックスを取得
		Dim workTableBodyIndex As Integer = WorkDocument.Body.IndexOf(workTable)
		'「屋内施設」p要素のindexを取得
		Dim workBeforeParagraph As Paragraph = workDoc.GetParagraph(TargetBeforeText, False, False, True)
		Dim workBeforeParagraphIndex As Integer = WorkDocument.Body.IndexOf(workBeforeParagraph)

		' Equal positions pass because both tests are strict. Example: a before-paragraph at 5, a
		' target at 7 and a table at 9 pass, but a table at 6 fails since 6 < 7.
		If workParagraphIndex < workBeforeParagraphIndex OrElse workTableBodyIndex < workParagraphIndex Then
			Return False
		End If

		'Otherwise, this is a correct answer.
		Return True

	End Function

End Class
