' Checks the section that starts at the paragraph containing MeanTextStart. The paragraph before
' it must hold a section break. The section properties that close the new section must match the
' answer document's in section type and in all six page margins. Those closing properties are
' found by rsid, falling back to the last SectionProperties in the body. The work and answer
' documents are resolved the same way and then compared in order, and the first difference returns
' False.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier4_1_3

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落のテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const MeanTextStart = "接着する"

    Protected Overrides Function VerifyInner() As Boolean

        '文字列"接着する"の含まれる段落を取得
        Dim workTargetParagraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        If workTargetParagraph Is Nothing Then
            Return False
        End If
        ' The index is taken over the direct Paragraph children of Body, so the previous paragraph
        ' is the preceding body-level paragraph, not one inside a table.
        Dim workTargetParagraphindex = WorkDocument.Body.Elements(Of Paragraph).IndexOf(workTargetParagraph)
        Dim workPrevParagraph = WorkDocument.Body.Elements(Of Paragraph)()(workTargetParagraphindex - 1)
        '対象段落を含む節設定を取得する
        Dim workSectionPrevious = workPrevParagraph.Descendants(Of SectionProperties).FirstOrDefault()
        ' A SectionProperties inside a paragraph marks a section break at the end of that
        ' paragraph. Without one just before the target, no new section starts there, so the work
        ' fails.
        If workSectionPrevious Is Nothing Then
            Return False
        End If
        ' Descendants returns elements in document order, so LastOrDefault picks the latest
        ' SectionProperties whose RsidSect equals the break's RsidR or RsidSect. Equals excludes
        ' the break itself, and sections with no RsidSect are skipped.
        Dim workSectionEnd = (From s In WorkDocument.Body.Descendants(Of SectionProperties)
                              Where s.RsidSect IsNot Nothing AndAlso (s.RsidSect.Value = workSectionPrevious.RsidR?.Value OrElse s.RsidSect.Value = workSectionPrevious.RsidSect?.Value) AndAlso (s.Equals(workSectionPrevious) = False)).LastOrDefault
        '途中で節区切りなしの場合は西暦で一旦終わっている
        If workSectionEnd Is Nothing Then
            ' When no other section shares the rsid, the last SectionProperties found anywhere in
            ' the body is used instead.
            workSectionEnd = WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault
        End If

        Dim answerTargetParagraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)
        Dim answerTargetParagraphindex = AnswerDocument.Body.Elements(Of Paragraph).IndexOf(answerTargetParagraph)
        Dim answerPrevParagraph = AnswerDocument.Body.Elements(Of Paragraph)()(answerTargetParagraphindex - 1)
        '対象段落を含む節設定を取得する
        Dim answerSectionPrevious = answerPrevParagraph.Descendants(Of SectionProperties).FirstOrDefault()
        ' The answer document is resolved with the same rsid rule and the same fallback as the
        ' work document.
        Dim answerSectionEnd = (From s In AnswerDocument.Body.Descendants(Of SectionProperties)
                              Where (s.RsidSect.Value = answerSectionPrevious.RsidR.Value OrElse s.RsidSect.Value = answerSectionPrevious.RsidSect.Value) AndAlso (s.Equals(answerSectionPrevious) = False)).LastOrDefault
        If answerSectionEnd Is Nothing Then
            answerSectionEnd = AnswerDocument.Body.Descendants(Of SectionProperties).LastOrDefault
        End If

        '因子2
        Dim workSectionType = workSectionEnd.Elements(Of SectionType).FirstOrDefault()
        Dim answerSectionType = answerSectionEnd.Elements(Of SectionType).FirstOrDefault()
        ' If both sides lack a SectionType, the check passes. If only one side lacks it, the check
        ' fails. Otherwise the Val values must match.
        If workSectionType Is Nothing Xor answerSectionType Is Nothing Then
            Return False
        ElseIf workSectionType Is Nothing AndAlso answerSectionType Is Nothing Then
        'nop
        ElseIf Not IsSameVal_OpenXmlSimpleType(workSectionType.Val, answerSectionType.Val, Nothing) Then
            Return False
        End If

        '因子3
        Dim workPageMargin = workSectionEnd.Elements(Of PageMargin).FirstOrDefault()
        Dim answerPageMargin = answerSectionEnd.Elements(Of PageMargin).FirstOrDefault()
        ' The margins are compared one attribute at a time: Left, Right, Header, Footer, Top and
        ' Bottom. The first difference returns False.
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Left, answerPageMargin.Left, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Right, answerPageMargin.Right, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Header, answerPageMargin.Header, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Footer, answerPageMargin.Footer, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Top, answerPageMargin.Top, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Bottom, answerPageMargin.Bottom, Nothing) Then
            Return False
        End If

        Return True

    End Function
End Class
