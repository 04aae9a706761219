' Checks a figure caption. The drawing whose DocProperties name equals DrawingName is located in
' each document through GetDrawingbyName. The paragraph right after the one holding it must read
' as one of TargetTextList and contain a simple field whose instruction matches the answer's.
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_1
    Inherits AbstractWordprocessingDocumentVerifier

	Private Const DrawingName As String = "図表 3"
	''' <summary>
	''' The accepted forms differ only in the separator after the number: none, an ASCII space or a
	''' full-width space.
	''' </summary>
	Private ReadOnly TargetTextList As New List(Of String)({"図表 1ジャンプの種類", "図表 1 ジャンプの種類", "図表 1　ジャンプの種類"})

	Protected Overrides Function VerifyInner() As Boolean

        '----------------------------------------------------
        '指定した図が含まれている段落を取得
        '----------------------------------------------------
        Dim workDrawing As Drawing = Me.GetDrawingbyName(Me.WorkDocument, DrawingName)
		Dim answerDrawing As Drawing = Me.GetDrawingbyName(Me.AnswerDocument, DrawingName)
        If workDrawing Is Nothing Then Return False

		Dim workCaptionParagraph As Paragraph = workDrawing.Ancestors(Of Paragraph)().FirstOrDefault().NextSibling(Of Paragraph)()
		Dim answerCaptionParagraph As Paragraph = answerDrawing.Ancestors(Of Paragraph)().FirstOrDefault().NextSibling(Of Paragraph)()

		If workCaptionParagraph Is Nothing Then Return False

		' InnerText joins all descendant text, including the field's displayed result, so the
		' whole caption must equal one listed form exactly.
		If TargetTextList.Contains(workCaptionParagraph.InnerText) = False Then Return False

		Dim workField As SimpleField = workCaptionParagraph.Descendants(Of SimpleField)().FirstOrDefault()
		Dim answerField As SimpleField = answerCaptionParagraph.Descendants(Of SimpleField)().FirstOrDefault()

		If workField Is Nothing Then Return False
		If Not Me.IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(workField.Instruction, answerField.Instruction, Nothing) Then Return False

		Return True
	End Function

	Public Function GetDrawingbyName(ByVal document As WordprocessingDocument, ByVal name As String) As Drawing
		Dim drawings As IEnumerable(Of Drawing) = document.Body.Descendants(Of Drawing)()
		Dim foundDrawing As Drawing = Nothing
		' Walks drawings in body order and stops at the first whose DocProperties name equals name
		' exactly. Drawings without DocProperties are skipped, and Nothing is returned when none
		' match.
		For Each d As Drawing In drawings
			Dim docProperties As DocProperties = d.Descendants(Of DocProperties)().FirstOrDefault()
			If docProperties Is Nothing Then
				Continue For
			End If
			If name.Equals(docProperties.Name) Then
				foundDrawing = d
				Exit For
			End If
		Next
		Return foundDrawing
	End Function
End Class
