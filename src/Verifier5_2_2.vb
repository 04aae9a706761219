' Passes only when the work document holds the picture named by PictureName and that picture's
' drawing carries an ArtisticFilmGrain effect. The answer document is not consulted.
Imports DocumentFormat.OpenXml.Office2010.Drawing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const PictureName As String = "img_02.jpg"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workDrawing = WorkDocument.GetDrawing(PictureName)
        If workDrawing Is Nothing Then
            Return False
        End If

        ' Descendants searches the whole drawing subtree, so the effect is found at whatever depth
        ' it sits.
        Dim workFilmGrain = workDrawing.Descendants(Of ArtisticFilmGrain)().FirstOrDefault()
        If workFilmGrain Is Nothing Then
            Return False
        End If
        Return True
    End Function

End Class
