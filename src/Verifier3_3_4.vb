' Checks the picture paragraph in the work document against the answer. Both documents must have
' the same number of paragraphs holding a Drawing, and the first such paragraph must be the
' document's last. Its justification must match, and it must contain effect, 3D scene and 3D shape
' elements.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier3_3_4
	Inherits AbstractWordprocessingDocumentVerifier

	Private Const TargetDrawingName As String = "図 2"

	Protected Overrides Function VerifyInner() As Boolean
		Dim TargetParaList As IEnumerable(Of Paragraph) = Me.WorkDocument.GetParagraphs()
		Dim AnswerParaList As IEnumerable(Of Paragraph) = Me.AnswerDocument.GetParagraphs()

		Dim TargetDrawPara As IEnumerable(Of Paragraph) = TargetParaList.Where(Function(t) t.Descendants(Of Drawing).Count > 0)
		Dim AnswerDrawPara As IEnumerable(Of Paragraph) = AnswerParaList.Where(Function(t) t.Descendants(Of Drawing).Count > 0)

		If TargetDrawPara.Count <> AnswerDrawPara.Count Then Return False

		Dim TargetPicturePara As Paragraph = TargetDrawPara(0)
		Dim AnswerPicturePara As Paragraph = AnswerDrawPara(0)

		' The picture must be at the very end, because the index of the first drawing paragraph
		' has to equal the index of the final paragraph.
		If TargetParaList.IndexOf(TargetPicturePara) <> TargetParaList.IndexOf(TargetParaList.Last) Then Return False
		If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of JustificationValues))(TargetPicturePara.ParagraphProperties?.Justification?.Val, AnswerPicturePara.ParagraphProperties?.Justification?.Val, Nothing) Then Return False
		' These three checks look only at the work paragraph, and only for whether the elements
		' exist, not for their values.
		If Not TargetPicturePara.Descendants(Of DocumentFormat.OpenXml.Drawing.EffectList).Count > 0 Then Return False
		If Not TargetPicturePara.Descendants(Of DocumentFormat.OpenXml.Drawing.Scene3DType).Count > 0 Then Return False
		If Not TargetPicturePara.Descendants(Of DocumentFormat.OpenXml.Drawing.Shape3DType).Count > 0 Then Return False

		Return True
	End Function

End Class
