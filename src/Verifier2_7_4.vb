' Compares a table of contents. In each document, the paragraph after the one matching
' MokujiStartText begins the entries, and GetMokujiParagraphs gathers the consecutive entries that
' follow. VerifyInner requires equal entry counts and equal text in each entry's first hyperlink,
' compared in order.
Imports DocumentFormat
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_4
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const MokujiStartText As String = "目次"

    Protected Overrides Function VerifyInner() As Boolean
        ' The entries start at the next sibling paragraph after the heading, and a learner
        ' document without that heading or a following paragraph fails.
        Dim workStartParagraph = WorkDocument.GetParagraph(MokujiStartText, False, False, True)?.NextSibling(Of OpenXml.Wordprocessing.Paragraph)()
        Dim answerStartParagraph = AnswerDocument.GetParagraph(MokujiStartText, False, False, True).NextSibling(Of OpenXml.Wordprocessing.Paragraph)()
        If workStartParagraph Is Nothing Then Return False

        Dim workMokujiParagraphList = GetMokujiParagraphs(workStartParagraph)
        Dim answerMokujiParagraphList = GetMokujiParagraphs(answerStartParagraph)
        If workMokujiParagraphList.Count <> answerMokujiParagraphList.Count Then Return False
        For i As Integer = 0 To workMokujiParagraphList.Count - 1
            Dim workParagraph = workMokujiParagraphList(i)
            Dim answerParagraph = answerMokujiParagraphList(i)
            Dim workText = GetText(workParagraph.GetFirstChild(Of OpenXml.Wordprocessing.Hyperlink))
            Dim answerText = GetText(answerParagraph.GetFirstChild(Of OpenXml.Wordprocessing.Hyperlink))
            ' The comparison is exact and ordinal, since it uses String.Equals.
            If Not workText.Equals(answerText) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects sibling paragraphs from startParagraph onward and stops at the first one without a
    ''' Hyperlink child. For example, three linked entries followed by body text give a list of
    ''' three.
    ''' </summary>
    Private Function GetMokujiParagraphs(ByVal startParagraph As OpenXml.Wordprocessing.Paragraph) As IEnumerable(Of OpenXml.Wordprocessing.Paragraph)
        Dim result As New List(Of OpenXml.Wordprocessing.Paragraph)
        Dim p As OpenXml.Wordprocessing.Paragraph = startParagraph
        'hyperlinkを持っているあいだは、目次のパラグラフであると判断する
        Do While p.GetFirstChild(Of OpenXml.Wordprocessing.Hyperlink)() IsNot Nothing
            result.Add(p)
            p = p.NextSibling(Of OpenXml.Wordprocessing.Paragraph)()
        Loop
        Return result
    End Function


End Class
