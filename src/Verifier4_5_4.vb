' Checks the paragraphs lying strictly between two marker paragraphs. The working document must
' have as many tables as the answer and the same number of paragraphs in that range, and each pair
' of paragraphs must yield the same text, with tabs counted. GetTargetParagraphList finds the
' range, and IsSameParagraphText compares each pair through GetParagraphTextWithTab.
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetBeforeText As String = "それぞれの要素を理解しましょう。"
    Private Const TargetAfterText As String = "これを式で表すと、資産－負債＝資本になります。"

    Protected Overrides Function VerifyInner() As Boolean
        ' Only the table counts are compared here, not table contents.
        If Not Me.WorkDocument.GetTables().Count = Me.AnswerDocument.GetTables().Count Then Return False

        Dim workParagraphList = GetTargetParagraphList(Me.WorkDocument, TargetBeforeText, TargetAfterText)
        ' A missing marker paragraph, or an empty range between the two, fails the check.
        If workParagraphList Is Nothing OrElse workParagraphList.Count = 0 Then Return False
        Dim answerParagraphList = GetTargetParagraphList(Me.AnswerDocument, TargetBeforeText, TargetAfterText)

        Dim workCount = workParagraphList.Count
        Dim answerCount = answerParagraphList.Count

        If Not workCount = answerCount Then Return False

        ' Paragraphs are paired by position within the range, and the first mismatching pair ends
        ' the check.
        For i As Integer = 0 To workCount - 1
            Dim workParagraph = workParagraphList(i)
            Dim answerParagraph = answerParagraphList(i)

            If Not IsSameParagraphText(workParagraph, answerParagraph) Then Return False
        Next

        Return True
    End Function

    Private Function GetTargetParagraphList(document As WordprocessingDocument, beforeText As String, afterText As String) As IEnumerable(Of Paragraph)
        Dim beforeParagraph = document.GetParagraph(beforeText, True, False, True)
        If beforeParagraph Is Nothing Then Return Nothing
        Dim beforeIndex As Integer = document.GetParagraphs().IndexOf(beforeParagraph)
        Dim afterParagraph = document.GetParagraph(afterText, True, False, True)
        If afterParagraph Is Nothing Then Return Nothing
        Dim afterIndex As Integer = document.GetParagraphs().IndexOf(afterParagraph)

        ' Both markers are excluded; for example, markers at indices 10 and 14 give paragraphs 11,
        ' 12 and 13. If the after marker precedes the before marker, the range is empty. The query
        ' is deferred, so each Count and each indexed access repeats the IndexOf scans.
        Return document.GetParagraphs().Where(Function(item) document.GetParagraphs().IndexOf(item) > beforeIndex AndAlso
                                    afterIndex > document.GetParagraphs().IndexOf(item))
    End Function

    ''' <summary>
    ''' 2つの段落が同一のテキストで構成されているか返します。
    ''' </summary>
    Private Function IsSameParagraphText(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
        Dim workText As String = Me.GetParagraphTextWithTab(workParagraph)
        Dim answerText As String = Me.GetParagraphTextWithTab(answerParagraph)

        Return workText.Equals(answerText)
    End Function

    ''' <summary>
    ''' 段落のテキストを返します。
    ''' 段落内にタブが含まれている場合、その部分をタブ文字に置き換えて返します。
    ''' </summary>
    Private Function GetParagraphTextWithTab(paragraph As Paragraph) As String
        Dim sb As New StringBuilder

        ' Only runs that are direct children of the paragraph are read, so text in runs nested
        ' inside other elements, such as hyperlinks, is not included.
        Dim runList = paragraph.Elements(Of Run)()
        If runList.Count() = 0 Then Return String.Empty
        For Each run In runList
            ' Each run emits at most one tab, placed before the run's first Text element. For
            ' example, a run holding a tab and "A" yields a tab character followed by "A".
            Dim tab = run.Elements(Of TabChar)().FirstOrDefault()
            If tab IsNot Nothing Then sb.Append(vbTab)

            Dim text = run.Elements(Of Text)().FirstOrDefault()
            If text IsNot Nothing Then sb.Append(text.Text)
        Next

        Return sb.ToString()
    End Function
End Class
