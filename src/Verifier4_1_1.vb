' Grades one task by finding the paragraph that contains TargetText in both the work and answer
' documents, then comparing that paragraph and the paragraphs directly before and after it. Each
' of the three checks tests only whether paragraph properties exist, not what they contain. The
' first check that fails returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_1

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落のテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const TargetText = "木漆、絵漆、砥の粉、地の粉、金粉などの材料と、"

    ''' <summary>
    ''' Returns True only when the target, previous and next paragraphs agree on whether paragraph
    ''' properties are present. A work document without the target text fails at once.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If workTargetParagraph Is Nothing Then
            Return False
        End If
        ' The position in GetParagraphs is kept so that the neighbours at index minus one and plus
        ' one can be read from the same list.
        Dim workTargetParagraphIndex = WorkDocument.GetParagraphs().IndexOf(workTargetParagraph)

        Dim answerTargetParagraph = AnswerDocument.GetParagraph(TargetText, True, False, True)
        Dim answerTargetParagraphIndex = AnswerDocument.GetParagraphs().IndexOf(answerTargetParagraph)

        '因子2
        If workTargetParagraph.ParagraphProperties Is Nothing Xor answerTargetParagraph.ParagraphProperties Is Nothing Then
            Return False
        End If

        '因子3
        Dim workPrevParagraph = WorkDocument.GetParagraphs()(workTargetParagraphIndex - 1)
        Dim answerPrevParagraph = AnswerDocument.GetParagraphs()(answerTargetParagraphIndex - 1)
        ' Example: if the work document's previous paragraph has properties and the answer's has
        ' none, False Xor True gives True, so the method returns False.
        If workPrevParagraph.ParagraphProperties Is Nothing Xor answerPrevParagraph.ParagraphProperties Is Nothing Then
            Return False
        End If

        '因子4
        Dim workNextParagraph = WorkDocument.GetParagraphs()(workTargetParagraphIndex + 1)
        Dim answerNextParagraph = AnswerDocument.GetParagraphs()(answerTargetParagraphIndex + 1)
        If workNextParagraph.ParagraphProperties Is Nothing Xor answerNextParagraph.ParagraphProperties Is Nothing Then
            Return False
        End If

        Return True

    End Function


End Class
