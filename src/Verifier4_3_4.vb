Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Checks the manual break in the heading paragraph named by TargetText. VerifyInner compares that
''' break's clear and type attributes with the answer's, and VerifyInnerMistake checks where the
''' break run sits relative to the heading text run.
''' </summary>
Public Class Verifier4_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "ワインの保存"

    Public Sub New()

    End Sub

    Protected Overloads Overrides Function VerifyInner() As Boolean
        ' Both paragraphs are found with the same text and flags, so the two sides describe the
        ' same heading.
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        End If

        ' 手動改ページの検索
        Dim workBreak As DocumentFormat.OpenXml.Wordprocessing.Break = workParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Break)().FirstOrDefault()
        ' Only the first Break in each paragraph is compared, and any later ones are ignored.
        Dim answerBreak As DocumentFormat.OpenXml.Wordprocessing.Break = answerParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Break)().FirstOrDefault()

        If workBreak Is Nothing Then
            Return False
        End If

        ' break ,clear属性が一致していればOK
        If Not IsSameVal_OpenXmlSimpleType(workBreak.Clear, answerBreak.Clear, Nothing) Then
            Return False
        End If

        ' break ,type属性が一致していればOK
        If Not IsSameVal_OpenXmlSimpleType(workBreak.Type, answerBreak.Type, Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Looks only at direct child runs of the heading paragraph. With runs [heading, break],
    ''' textIndex 0 &lt; breakIndex 1 gives False. With [break, heading], 1 &lt; 0 is false, so it
    ''' gives True. A single run holding both also gives True.
    ''' </summary>
    Protected Overloads Overrides Function VerifyInnerMistake() As Boolean

        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)

        Dim runs As IEnumerable(Of Run) = workParagraph.Elements(Of Run)()
        ' Index of the first run that contains a Break, or -1 if no run does.
        Dim workBreakIndex As Integer = runs.IndexOf(runs.FirstOrDefault(Function(r) r.Descendants(Of Break)().FirstOrDefault IsNot Nothing))
        ' The run's first Text must equal the whole heading. A heading split across runs gives -1.
        Dim workTextIndex As Integer = runs.IndexOf(runs.FirstOrDefault(Function(r) r.Descendants(Of Text)().FirstOrDefault IsNot Nothing AndAlso
                                                                                    r.Descendants(Of Text)().FirstOrDefault.Text.Equals(TargetText)))

        If workBreakIndex = -1 OrElse workTextIndex = -1 Then
            Return False
        End If

        ' 逆順判定
        If workTextIndex < workBreakIndex Then
            Return False
        End If

        Return True
    End Function
End Class
