' Passes when the working document's page margins match the answer's, by delegating to
' ComparePageMargin with all four trailing arguments set to zero.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workMargin = Me.WorkDocument.PageMargin
        Dim answerMargin = Me.AnswerDocument.PageMargin

        Return Me.ComparePageMargin(workMargin, answerMargin, 0, 0, 0, 0)
    End Function

End Class
