' Compares the line spacing of the paragraph containing MeanTextStart, and of the paragraphs
' directly before and after it, between the work and answer documents. VerifyInner finds the
' paragraph in each document and takes its index in GetParagraphs. It then walks offsets -1, 0 and
' +1, passing each pair to IsSameSpacingBetween. That helper accepts a pair where both sides lack
' properties or spacing, and otherwise requires Line and LineRule to match.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_2

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落のテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const MeanTextStart = "金継ぎとは、割れたり、欠けたりした陶磁器を漆で接着し、"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetParagraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        If workTargetParagraph Is Nothing Then
            Return False
        End If
        Dim answerTargetParagraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)

        'NOTE: 段落の順番もチェックしておく
        Dim workParagraphs = WorkDocument.GetParagraphs()
        Dim answerParagraphs = AnswerDocument.GetParagraphs()
        ' The indexes come from the same lists the loop reads, so offset i reaches the matching
        ' neighbour in each document.
        Dim workTargetParagraphIndex = workParagraphs.IndexOf(workTargetParagraph)
        Dim answerTargetParagraphIndex = answerParagraphs.IndexOf(answerTargetParagraph)

        '因子2：間隔
        For i = -1 To 1
            ' For i = -1 the pair is the two preceding paragraphs, for 0 the two targets, and for
            ' 1 the two following paragraphs. The first mismatch ends the check.
            If IsSameSpacingBetween(workParagraphs.ElementAtOrDefault(workTargetParagraphIndex + i),
                                    answerParagraphs.ElementAtOrDefault(answerTargetParagraphIndex + i)) = False Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>2つの段落の間隔が同一かを返却する</summary>
    Private Function IsSameSpacingBetween(workP As Paragraph, answerP As Paragraph) As Boolean
        Dim workPProp = workP.Elements(Of ParagraphProperties).FirstOrDefault()
        Dim answerPProp = answerP.Elements(Of ParagraphProperties).FirstOrDefault()
        ' Xor fails when exactly one side has paragraph properties. When both lack them, the
        ' spacing counts as equal.
        If workPProp Is Nothing Xor answerPProp Is Nothing Then
            Return False
        ElseIf workPProp Is Nothing AndAlso answerPProp Is Nothing Then
            Return True
        End If

        If workPProp.SpacingBetweenLines Is Nothing Xor answerPProp.SpacingBetweenLines Is Nothing Then
            Return False
        ElseIf workPProp.SpacingBetweenLines Is Nothing AndAlso answerPProp.SpacingBetweenLines Is Nothing Then
            Return True
        End If

        ' Only Line and LineRule are compared, so other spacing attributes such as Before and
        ' After do not affect the result.
        If Not IsSameVal_OpenXmlSimpleType(workPProp.SpacingBetweenLines.Line,
                         answerPProp.SpacingBetweenLines.Line, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workPProp.SpacingBetweenLines.LineRule,
                         answerPProp.SpacingBetweenLines.LineRule, Nothing) Then Return False

        Return True
    End Function

End Class
