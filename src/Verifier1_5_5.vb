' Passes when the working document's subtitle is exactly equal to the answer document's subtitle.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.5.5]サブタイトルを解答のレイアウトの通りにする
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim subTitleTarget As String = workDocument.SubTitle
        Dim subTitleAnswer As String = answerDocument.SubTitle

        ' A missing subtitle in the working document fails at once.
        If subTitleTarget Is Nothing Then
            Return False
        End If

        ' String.Equals is ordinal, so spacing and case must match.
        Return subTitleTarget.Equals(subTitleAnswer)

    End Function
End Class
