' Checks that the paragraph GetParagraph finds for TargetText in the worked document holds an
' inline content control. That control's text must equal the first one in the answer's matching
' paragraph. A missing paragraph or control in the worked document fails.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier2_4_3
    Inherits AbstractWordprocessingDocumentVerifier

#Region "Objects"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        Else
            Dim workSdtRun As SdtRun = workParagraph.Elements(Of SdtRun).FirstOrDefault
            If workSdtRun Is Nothing Then
                Return False
            Else
                Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
                Dim answerSdtRun As SdtRun = answerParagraph.Elements(Of SdtRun).FirstOrDefault
                ' Comparison is on InnerText, so formatting differences are ignored.
                Return workSdtRun.InnerText = answerSdtRun.InnerText
            End If
        End If
    End Function

    Private Const TargetText As String = "血圧の測り方"

#End Region

End Class
