' Checks the text of a paragraph inside a drawing against the answer document. On each side,
' VerifyInner finds the first drawing whose text contains TargetDrawingText using
' GetDrawingByPartText. It narrows to the first GraphicData in that drawing holding the text, then
' takes the first paragraph inside it that contains targetText. The work passes only when the two
' paragraphs' full InnerText values are equal.
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier4_7_3
	Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier


	Private Const TargetDrawingText As String = "山野沢市三吉１２３４－５"
	Private Const targetText As String = "山野沢少年自然の家"


	''' <summary>
	''' 内部のメソッドにおいて、各設問の評価を行います.
	''' </summary>
	''' <returns></returns>
	Protected Overrides Function VerifyInner() As Boolean


		'ユーザが作成したよう
		Dim workDoc As Mos2016.Core.WordprocessingDocument = WorkDocument
		Dim answerDoc As Mos2016.Core.WordprocessingDocument = AnswerDocument

		'指定されたテキストを含む図を探す(Work側)
		Dim workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = GetDrawingByPartText(workDoc, TargetDrawingText)
		If workDrawing Is Nothing Then
			Return False
		End If

		'指定されたテキストを含む図を探す(Answer側)
		Dim answerDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = GetDrawingByPartText(answerDoc, TargetDrawingText)

		'指定された文字を内部に含む図形領域ごと探す
		Dim workGraphicData As DocumentFormat.OpenXml.Drawing.GraphicData = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault(Function(g) g.InnerText.Contains(TargetDrawingText))
		Dim answerGraphicData As DocumentFormat.OpenXml.Drawing.GraphicData = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault(Function(g) g.InnerText.Contains(TargetDrawingText))

		'内部の対象文字を含んだ段落情報の取得
		Dim workTargetPara As DocumentFormat.OpenXml.Wordprocessing.Paragraph = workGraphicData.Descendants(Of Paragraph)().FirstOrDefault(Function(p) p.InnerText.Contains(targetText))
		' The paragraph is located by containing targetText, but the comparison below uses its
		' whole text, so any extra or missing characters elsewhere in it fail.
		If workTargetPara Is Nothing Then
			Return False
		End If
		Dim answerTargetPara As DocumentFormat.OpenXml.Wordprocessing.Paragraph = answerGraphicData.Descendants(Of Paragraph)().FirstOrDefault(Function(p) p.InnerText.Contains(targetText))

		'テキストの比較を行う
		If workTargetPara.InnerText.Equals(answerTargetPara.InnerText) = False Then
			Return False
		End If

		'結果成功とする
		Return True

	End Function

	''' <summary>
	''' 指定されたテキストを含む図を取得します.
	''' </summary>
	''' <returns></returns>
	Public Function GetDrawingByPartText(document As Mos2016.Core.WordprocessingDocument, text As String) As DocumentFormat.OpenXml.Wordprocessing.Drawing

		If text Is Nothing Then
			Return Nothing
		End If

		' Searches every Drawing in the main document in document order and returns the first one
		' that matches, or Nothing.
		Dim drawings As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Drawing) = document.Document.MainDocumentPart.Document.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)()

		For Each candidate As DocumentFormat.OpenXml.Wordprocessing.Drawing In drawings

			' Text elements are joined per drawing before the search, so a target split across
			' several runs still matches. The text of every shape inside one drawing is joined
			' together.
			Dim builder As New System.Text.StringBuilder()

			For Each textElement As DocumentFormat.OpenXml.Wordprocessing.Text In candidate.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)()
				builder.Append(textElement.Text)
			Next

			If builder.ToString().Contains(text) Then
				Return candidate
			End If

		Next

		Return Nothing

	End Function

End Class
