' Checks the highlighting of the run that holds exactly TargetText. VerifyInner passes when that
' run has a yellow highlight in its own run properties. VerifyInnerMistake passes when neither
' neighbouring run in the same paragraph carries any highlight, so the highlight stops at the
' target text.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_7_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "科学調査結果"
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetPara As Paragraph = WorkDocument.GetParagraph(TargetText, True, True, True)

        ' The run must contain exactly one Text element equal to TargetText, so a run that splits
        ' the phrase or adds characters is not found.
        Dim targetRun As Run =
            targetPara?.Elements(Of Run)().Where(Function(r) r.Elements(Of Text).Count = 1 AndAlso TargetText.Equals(r.Elements(Of Text).FirstOrDefault.Text)).FirstOrDefault
        If targetRun Is Nothing Then
            Return False
        End If
        If targetRun.RunProperties Is Nothing Then
            Return False
        End If
        Dim highlight As Highlight =
            targetRun.RunProperties.Highlight
        If highlight Is Nothing Then
            Return False
        End If

        ' Only the Yellow value passes; a highlight of any other color fails.
        If Not highlight.Val.Value = HighlightColorValues.Yellow Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim targetPara As Paragraph = WorkDocument.GetParagraph(TargetText, True, True, True)

        Dim targetRun As Run =
            targetPara.Elements(Of Run)()?.Where(Function(r) r.Elements(Of Text).Count = 1 AndAlso TargetText.Equals(r.Elements(Of Text).FirstOrDefault.Text)).FirstOrDefault

        'hilightが設定されている
        Dim beforeRun As Run =
            targetPara.Elements(Of Run).ElementAtOrDefault(targetPara.Elements(Of Run).IndexOf(targetRun) - 1)
        ' ElementAtOrDefault returns Nothing for an out-of-range index, so a target at index 0
        ' asks for index -1 and the missing neighbour passes.
        If beforeRun IsNot Nothing AndAlso beforeRun.RunProperties IsNot Nothing Then
            Dim beforeHilight As Highlight =
                beforeRun.RunProperties.Highlight
            If beforeHilight IsNot Nothing Then
                Return False
            End If
        End If

        Dim nextRun As Run =
            targetPara.Elements(Of Run).ElementAtOrDefault(targetPara.Elements(Of Run).IndexOf(targetRun) + 1)
        If nextRun IsNot Nothing AndAlso nextRun.RunProperties IsNot Nothing Then
            Dim nextHilight As Highlight =
                nextRun.RunProperties.Highlight
            If nextHilight IsNot Nothing Then
                Return False
            End If
        End If

        Return True

    End Function

End Class
