' Checks that the paragraphs between two marker paragraphs read the same, tabs included, in the
' worked and answer documents. The table counts must match first. GetTargetParagraphList locates
' both markers by text and returns the paragraphs strictly between them by position. The two lists
' must be the same length, and each pair in order must pass IsSameParagraphText, which compares
' strings built by GetParagraphTextWithTab.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text

Public Class Verifier2_4_2
    Inherits AbstractWordprocessingDocumentVerifier

#Region "Objects"

    Protected Overrides Function VerifyInner() As Boolean
        If WorkDocument.GetTables.Count <> AnswerDocument.GetTables.Count Then
            Return False
        Else
            Dim workParagraphList As IEnumerable(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetBeforeText, TargetAfterText)
            ' Nothing means a marker paragraph was not found, and an empty range also fails.
            If workParagraphList Is Nothing OrElse workParagraphList.Count = 0 Then
                Return False
            Else
                Dim answerParagraphList As IEnumerable(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetBeforeText, TargetAfterText)
                If workParagraphList.Count <> answerParagraphList.Count Then
                    Return False
                Else
                    ' Pairs are compared by position, so the same lines in a different order fail.
                    For i As Integer = 0 To workParagraphList.Count - 1
                        Dim workParagraph As Paragraph = workParagraphList.ElementAtOrDefault(i)
                        Dim answerParagraph As Paragraph = answerParagraphList.ElementAtOrDefault(i)
                        If Not IsSameParagraphText(workParagraph, answerParagraph) Then
                            Return False
                        End If
                    Next

                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' beforeText と afterText に挟まれた範囲のParagraphのリストを返す。
    ''' </summary>
    Private Function GetTargetParagraphList(document As WordprocessingDocument,
                                            beforeText As String,
                                            afterText As String) As IEnumerable(Of Paragraph)
        Dim beforeParagraph As Paragraph = document.GetParagraph(beforeText, True, False, True)
        If beforeParagraph Is Nothing Then
            Return Nothing
        End If

        Dim beforeIndex As Integer = document.GetParagraphs.IndexOf(beforeParagraph)
        Dim afterParagraph As Paragraph = document.GetParagraph(afterText, True, False, True)
        If afterParagraph Is Nothing Then
            Return Nothing
        End If

        Dim afterIndex As Integer = document.GetParagraphs.IndexOf(afterParagraph)

        ' For example, markers at positions 3 and 8 keep paragraphs 4 to 7, and if the after
        ' marker precedes the before marker nothing is kept. The result is lazy, so each Count or
        ' ElementAtOrDefault on it runs this search again.
        Return document.GetParagraphs.Where(Function(t) beforeIndex < document.GetParagraphs.IndexOf(t) AndAlso afterIndex > document.GetParagraphs.IndexOf(t))
    End Function

    '''<summary>
    '''  2つのParagraphのテキスト(Tab含む)が同一なら、True
    ''' </summary>
    Private Function IsSameParagraphText(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
        Dim workParagraphText As String = GetParagraphTextWithTab(workParagraph)
        Dim answerParagraphText As String = GetParagraphTextWithTab(answerParagraph)
        Return workParagraphText.Equals(answerParagraphText)
    End Function

    '''<summary>
    '''  Paragraph内のテキストを取得する(Tab含む)
    ''' </summary>
    Private Function GetParagraphTextWithTab(paragraph As Paragraph) As String
        Dim textBuffer As StringBuilder = New StringBuilder()
        ' Only direct Run children are read, so text held inside hyperlinks or other wrappers is
        ' not included.
        Dim Runs = paragraph.Elements(Of Run)()
        If Runs.Count = 0 Then
            Return String.Empty
        End If
        For Each targetRun As Run In Runs
            ' Within a run, a tab, if present, is written before the run's first Text whatever
            ' their order in the run, and at most one of each is taken.
            Dim Tab = targetRun.Elements(Of TabChar)().FirstOrDefault()
            If Tab IsNot Nothing Then
                textBuffer.Append(vbTab)
            End If
            Dim runText = targetRun.Elements(Of Text)().FirstOrDefault()
            If runText IsNot Nothing Then
                textBuffer.Append(runText.Text)
            End If
        Next
        Return textBuffer.ToString()
    End Function

    Private Const TargetBeforeText As String = "自己管理できているか、下の項目をチェックしてみましょう。"
    Private Const TargetAfterText As String = "規則正しい睡眠と休息を！"


#End Region

End Class
