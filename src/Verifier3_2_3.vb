' VerifyInner requires that the paragraph matched by "＊" is gone. It also requires that the
' paragraph holding "瓶詰めのホールトマト" remains, followed by a footnote reference whose footnote matches
' the answer document's. VerifyInnerMistake separately checks which paragraph directly follows
' "を加えて調味したものです。". IsSameFootnote finds the reference run, and GetFootnote resolves its id through
' the footnotes part.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016
Imports Zalrovan.Mos.Mos2016.Core
''' <summary>
'''  3.2.3の検証を実行する
''' </summary>
Public Class Verifier3_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetParagraphText As String = "瓶詰めのホールトマト"
    Private Const TargetfootNoteText As String = "＊"
    Private Const BeforeParagraphText As String = "を加えて調味したものです。"
    Private Const AfterParagraphText As String = "栄養素"


    ''' <summary>
    ''' 検証処理(内部)
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' 対象脚注が削除されていることを確認
        Dim workFootnoteTarget As Paragraph = WorkDocument.GetParagraph(TargetfootNoteText, True, False, True)
        ' A match here means the marker paragraph is still present, which fails the check.
        If workFootnoteTarget IsNot Nothing Then Return False

        ' 対象テキストが残っていることを確認
        Dim workTargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If workTargetParagraph Is Nothing Then Return False
        ' The answer paragraph found here is the reference for the footnote comparison.
        Dim answerTargetParagraph As Paragraph = AnswerDocument.GetParagraph(TargetParagraphText, True, False, True)
        '内容が残っていることを確認
        If Not IsSameFootnote(workTargetParagraph, answerTargetParagraph, TargetParagraphText) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' ユーザ操作チェック(内部)
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' テキスト「を加えて調味したものです。」の次の段落が「栄養素」であることを確認
        Dim workBeforeParagraph As Paragraph = WorkDocument.GetParagraph(BeforeParagraphText, True, False, True)
        If workBeforeParagraph Is Nothing Then Return False
        Dim workAfterParagraph As Paragraph = CType(workBeforeParagraph.NextSibling(), Paragraph)
        ' The comparison is exact with no trimming, so extra spaces or added text in that next
        ' paragraph fail the check.
        If Not workAfterParagraph.InnerText.Equals(AfterParagraphText) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Finds the first run whose first Text ends with beforeFootNoteText and requires the run right
    ''' after it to hold a FootnoteReference. It then compares the footnotes referenced on both
    ''' sides. For example, a matching run followed by a run with a reference of id 2 leads to
    ''' footnote 2 of each document.
    ''' </summary>
    Private Function IsSameFootnote(workParagraph As Paragraph, answerparagraph As Paragraph, beforeFootNoteText As String) As Boolean
        Dim workRuns = workParagraph.Elements(Of Run)()
        Dim answerRuns = answerparagraph.Elements(Of Run)()
        Dim workRun = workRuns.Where(Function(t) t.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso t.Elements(Of Text)().FirstOrDefault().Text.EndsWith(beforeFootNoteText)).FirstOrDefault
        Dim answerRun = answerRuns.Where(Function(t) t.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso t.Elements(Of Text)().FirstOrDefault().Text.EndsWith(beforeFootNoteText)).FirstOrDefault
        If workRun Is Nothing Then Return False
        Dim workIndex = workRuns.IndexOf(workRun)
        Dim answerIndex = answerRuns.IndexOf(answerRun)
        ' Fails when the matching run is the last run of the paragraph, so no reference can follow
        ' it.
        If workRuns.ElementAtOrDefault(workIndex + 1) Is Nothing Then Return False
        Dim workNextRun = workRuns.ElementAtOrDefault(workIndex + 1)
        Dim workFootnoteReference = workNextRun.Elements(Of FootnoteReference).FirstOrDefault
        If workFootnoteReference Is Nothing Then Return False
        Dim answerNextRun = answerRuns.ElementAtOrDefault(answerIndex + 1)
        Dim answerfootNoteReference = answerNextRun.Elements(Of FootnoteReference).FirstOrDefault
        Dim workFootnote = GetFootnote(WorkDocument, CInt(workFootnoteReference.Id.Value))
        Dim answerFootnote = GetFootnote(AnswerDocument, CInt(answerfootNoteReference.Id.Value))
        If workFootnote Is Nothing Then Return False
        ' The two footnotes must agree in how many RunStyle elements they contain and in their
        ' text after trimming outer whitespace.
        Dim answerStyleCount = answerFootnote.Descendants(Of RunStyle).Count()
        Dim workStyleCount = workFootnote.Descendants(Of RunStyle).Count()
        If Not answerStyleCount = workStyleCount Then Return False
        If workFootnote.InnerText.Trim <> answerFootnote.InnerText.Trim Then Return False

        Return True
    End Function

    Protected Function GetFootnote(document As WordprocessingDocument, id As Integer) As Footnote
        Dim footnotesPart = document.Document.MainDocumentPart.FootnotesPart
        If footnotesPart Is Nothing Then Return Nothing
        Dim footnotesElement = footnotesPart.Footnotes
        If footnotesElement Is Nothing Then Return Nothing
        ' Returns Nothing when the footnotes part, its root element, or a footnote with this id is
        ' missing. If ids repeat, the first footnote in document order is returned.
        Return footnotesElement.Elements(Of Footnote).Where(Function(e) e.Id.Value = id).FirstOrDefault()
    End Function
End Class
