' Checks that TargetText sits outside every table, and that the paragraph GetParagraph returns for
' it has the same full text as in the answer document.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_6_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText = "申し込み確認書、筆記用具、事前アンケート用紙"

    Protected Overrides Function VerifyInner() As Boolean

        ' 表内に存在すればエラー
        Dim table = WorkDocument.GetTables().FirstOrDefault(
            Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text).Where(
                Function(e) e.Text.Equals(TargetText)).Count > 0)
        If Not table Is Nothing Then Return False


        Dim paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        If paragraph Is Nothing Then Return False

        ' InnerText joins all text in the paragraph, so extra or missing characters around
        ' TargetText fail.
        If Not paragraph.InnerText.Equals(answerParagraph.InnerText) Then
            Return False
        End If

        Return True
    End Function

End Class
