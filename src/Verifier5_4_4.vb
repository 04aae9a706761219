' Checks that the worked document's paragraph containing TargetText begins with a run that holds a
' break. The break's type must also match that of the first such break in the answer's paragraph.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText As String = "曲線的なコースを取るもの"
    Protected Overrides Function VerifyInner() As Boolean
        Dim workTargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerTargetParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        If workTargetParagraph Is Nothing Then Return False
        Dim workBreakRun = workTargetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) Not (r.Descendants(Of Break).FirstOrDefault Is Nothing))
        Dim ansBreakRun = answerTargetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) Not (r.Descendants(Of Break).FirstOrDefault Is Nothing))
        If workBreakRun Is Nothing Then Return False
        ' The first run that contains a break must also be the paragraph's first run, so any run
        ' before the break fails the check.
        If workTargetParagraph.Descendants(Of Run).IndexOf(workBreakRun) <> 0 Then Return False
        Dim workBreak = workBreakRun.Elements(Of Break).FirstOrDefault
        Dim ansBreak = ansBreakRun.Elements(Of Break).FirstOrDefault
        If Not IsSameVal_OpenXmlSimpleType(workBreak.Type, ansBreak.Type, Nothing) Then Return False


        Return True
    End Function

End Class
