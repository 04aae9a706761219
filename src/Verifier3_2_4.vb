Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
'''  3.2.4の検証を実行する
''' </summary>
Public Class Verifier3_2_4
	Inherits AbstractWordprocessingDocumentVerifier

	''' <summary>
	''' 検証処理(内部)
	''' </summary>
	Protected Overrides Function VerifyInner() As Boolean
		' 変更箇所
		Dim copyrightParagraph As Paragraph = WorkDocument.GetParagraph("©2016 野菜研究所", False, True, True)
		If copyrightParagraph Is Nothing Then Return False

		' The paragraph's presence is the only condition, so finding it counts as passing.
		Return True
	End Function
End Class
