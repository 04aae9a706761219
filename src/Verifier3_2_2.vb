' Passes when the work document's "Picture 26" carries an artistic marker effect.
' GetArtisticMarker walks from the picture to its first ImageEffect, then to the first
' ArtisticMarker inside that effect.
Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports DocumentFormat.OpenXml.Office2010.Drawing
Imports Zalrovan.Mos.Mos2016
Imports Zalrovan.Mos.Mos2016.Core


''' <summary>
'''  3.2.2の検証を実行する
''' </summary>
Public Class Verifier3_2_2
	Inherits AbstractWordprocessingDocumentVerifier

	''' <summary>
	''' 検証処理(内部)
	''' </summary>
	Protected Overrides Function VerifyInner() As Boolean

		Dim pic As Picture = WorkDocument.GetPicture("Picture 26")
		Dim marker = GetArtisticMarker(pic)
		If marker Is Nothing Then Return False
		Return True

	End Function

	''' <summary>
	''' Returns Nothing when the picture is missing or holds no ImageEffect, so VerifyInner needs
	''' only one null test.
	''' </summary>
	Private Function GetArtisticMarker(pic As Picture) As ArtisticMarker
		If pic Is Nothing Then Return Nothing
		Dim imgEffect = pic.Descendants(Of ImageEffect)().FirstOrDefault()
		If imgEffect Is Nothing Then Return Nothing
		Return imgEffect.Descendants(Of ArtisticMarker)().FirstOrDefault()
	End Function
End Class
