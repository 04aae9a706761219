' Checks the spacing before and after paragraphs, located by their position in each document's
' paragraph list. VerifyInner compares the paragraph that holds TargetText with its counterpart in
' the answer. VerifyInnerMistake compares the paragraphs just before and after it. Both pass
' indexes to IsSameSpacingBetweenLines, which looks the paragraphs up again by position.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>行間の変更</summary>
Public Class Verifier2_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "参加・不参加"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then Return False

        ' Indexes are passed on instead of paragraph objects, so the same helper can also reach
        ' the neighbours one position away.
        Dim workIndex = WorkDocument.GetParagraphs().IndexOf(workParagraph)
        Dim answerIndex = AnswerDocument.GetParagraphs().IndexOf(answerParagraph)

        If Not IsSameSpacingBetweenLines(workIndex, answerIndex) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' For a target at work index 5, work paragraphs 4 and 6 are compared with the answer
    ''' paragraphs at answerIndex - 1 and answerIndex + 1. A neighbour is skipped only when the
    ''' target is first or last in the work document.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

        Dim workIndex = WorkDocument.GetParagraphs().IndexOf(workParagraph)
        Dim answerIndex = AnswerDocument.GetParagraphs().IndexOf(answerParagraph)

        If workIndex > 0 Then
            If Not IsSameSpacingBetweenLines(workIndex - 1, answerIndex - 1) Then Return False
        End If
        If workIndex < WorkDocument.GetParagraphs.Count - 1 Then
            If Not IsSameSpacingBetweenLines(workIndex + 1, answerIndex + 1) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares only Before, BeforeLines, After and AfterLines, so a change to line height alone
    ''' does not fail here. BeforeLines and AfterLines count hundredths of a line, so 100 means one
    ''' line. A paragraph with no ParagraphProperties yields Nothing through ?. and is treated as
    ''' having no spacing.
    ''' </summary>
    Private Function IsSameSpacingBetweenLines(workIndex As Integer, answerIndex As Integer) As Boolean
        '次の段落の行間
        Dim workSpacingBetweenLines = WorkDocument.GetParagraphs()(workIndex).ParagraphProperties?.SpacingBetweenLines
        Dim answerSpacingBetweenLines = AnswerDocument.GetParagraphs()(answerIndex).ParagraphProperties?.SpacingBetweenLines
        If (workSpacingBetweenLines Is Nothing) Xor (answerSpacingBetweenLines Is Nothing) Then Return False

        If (workSpacingBetweenLines Is Nothing) And (answerSpacingBetweenLines Is Nothing) Then
            Return True
        End If
        If Not IsSameVal_OpenXmlSimpleType(workSpacingBetweenLines.Before, answerSpacingBetweenLines.Before, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workSpacingBetweenLines.BeforeLines, answerSpacingBetweenLines.BeforeLines, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workSpacingBetweenLines.After, answerSpacingBetweenLines.After, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workSpacingBetweenLines.AfterLines, answerSpacingBetweenLines.AfterLines, Nothing) Then Return False


        Return True

    End Function

End Class
