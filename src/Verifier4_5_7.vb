' Checks that the work document has a bookmark with the given name starting in the paragraph that
' holds the target text, with its end in that paragraph or a later one, and that the figure with
' the given title sits at or after the bookmark's end. VerifyInner finds the target paragraph and
' the BookmarkStart inside it. GetBookmarkEnd then finds the matching BookmarkEnd by id anywhere
' in the main part. The paragraph that holds or precedes that end is compared by paragraph index
' with the target paragraph and with the figure's paragraph, which GetDrawingByTitle locates. Any
' missing element makes the check return False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_7
    Inherits Zalrovan.Mos.Mos2016.Core.AbstractWordprocessingDocumentVerifier

    '検定でチェックするの文字列
    Private Const TargetParagraphText As String = "簿記の五大要素とは"
    '検定でチェックする図の代替テキスト
    Private Const Drawingtitle As String = "簿記の五大要素"
    Private Const BookmarkName As String = "要確認"

    Protected Overrides Function VerifyInner() As Boolean

        '検定でチェックする段落を指定する
        Dim TargetparagraphWork As Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If TargetparagraphWork Is Nothing Then
            Return False
        End If

        'Docuwmentの中での位置を取得
        Dim TargetParagraphIndex As Integer = WorkDocument.GetParagraphs.IndexOf(TargetparagraphWork)
        'ブックマークを取得
        Dim BookmarkStartWork As BookmarkStart = TargetparagraphWork.Descendants(Of BookmarkStart).Where(Function(b) b.Name IsNot Nothing AndAlso b.Name.Value.Equals(BookmarkName)).FirstOrDefault

        If BookmarkStartWork Is Nothing Then
            Return False
        End If

        ' A bookmark's start and end are paired only through their shared id, so the end can be
        ' anywhere in the body and is searched for document-wide.
        Dim BookmarkEndWork As BookmarkEnd = GetBookmarkEnd(WorkDocument, BookmarkStartWork.Id)
        If BookmarkEndWork Is Nothing Then
            Return False
        End If

        '『簿記の五大要素とは』の段落のつぎの段落にブックマークがあることをチェック.
        Dim NextParagraphWork As Paragraph = BookmarkEndWork.Ancestors(Of Paragraph).FirstOrDefault
        If NextParagraphWork Is Nothing Then
            ' The BookmarkEnd is not inside a paragraph here, so the nearest paragraph before it
            ' among its parent's children stands in for it; for children [P0, P1, BookmarkEnd, P2]
            ' this picks P1.
            NextParagraphWork = BookmarkEndWork.Parent.Elements(Of Paragraph).Where(Function(p) BookmarkEndWork.Parent.Elements.IndexOf(p) < BookmarkEndWork.Parent.Elements.IndexOf(BookmarkEndWork)).OrderByDescending(Function(p) BookmarkEndWork.Parent.Elements.IndexOf(p)).FirstOrDefault
            If NextParagraphWork Is Nothing Then
                Return False
            End If
        Else
            ' If the bookmark ends in the target paragraph itself, every direct-child run of that
            ' paragraph must lie between the start and end positions among its children, so the
            ' bookmark must cover all of the paragraph's runs.
            If WorkDocument.GetParagraphs.IndexOf(NextParagraphWork) = WorkDocument.GetParagraphs.IndexOf(TargetparagraphWork) Then
                For Each RunWork As Run In TargetparagraphWork.Elements(Of Run)
                    If TargetparagraphWork.ChildElements.IndexOf(RunWork) < TargetparagraphWork.ChildElements.IndexOf(BookmarkStartWork) OrElse _
                        TargetparagraphWork.ChildElements.IndexOf(BookmarkEndWork) < TargetparagraphWork.ChildElements.IndexOf(RunWork) Then
                        Return False
                    End If
                Next
            End If
        End If

        'ブックマークより『簿記の五大要素とは』のテキストを含む段落のほうが前であること
        Dim BookmarkEndParagraphIndex As Integer = WorkDocument.GetParagraphs.IndexOf(NextParagraphWork)

        'ブックマークより図のほうがあとであること
        ' A missing figure gives index -1, which comes before the bookmark and fails.
        Dim DrawingParagraph As Paragraph = GetDrawingByTitle(WorkDocument, Drawingtitle)?.Ancestors(Of Paragraph).FirstOrDefault
        Dim DrawingParagraphIndex As Integer = WorkDocument.GetParagraphs.IndexOf(DrawingParagraph)

        ' Equal indexes pass both tests; with target 5, end paragraph 5 and figure 7 the result is
        ' True.
        If BookmarkEndParagraphIndex < TargetParagraphIndex OrElse DrawingParagraphIndex < BookmarkEndParagraphIndex Then
            Return False
        Else
            Return True
        End If

    End Function

    '指定された id を参照する BookmarkEnd を検索します.
    Private Function GetBookmarkEnd(document As Mos2016.Core.WordprocessingDocument, id As DocumentFormat.OpenXml.StringValue) As DocumentFormat.OpenXml.Wordprocessing.BookmarkEnd
        ' Returns the first BookmarkEnd in document order whose id string equals the start's id,
        ' or Nothing when none matches.
        Return document.Document.MainDocumentPart.RootElement.Descendants(Of BookmarkEnd).Where(Function(b) b.Id IsNot Nothing AndAlso b.Id.Value.Equals(id.Value)).FirstOrDefault
    End Function

    ''' <summary>
    ''' 指定した代替テキストのDrawingオブジェクトを返します.
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="Title"></param>
    ''' <returns></returns>
    Public Function GetDrawingByTitle(document As Mos2016.Core.WordprocessingDocument, Title As String) As Drawing
        ' Walks every Drawing in the main document in document order and returns the first one
        ' whose DocProperties Title compares equal to Title.
        Dim Drawings As IEnumerable(Of Drawing) = document.Document.MainDocumentPart.Document.Descendants(Of Drawing)()
        Dim ResultDrawing As Drawing = Nothing

        For Each DrawingWork As Drawing In Drawings
            Dim DocPropertiesWork As DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties = DrawingWork.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().FirstOrDefault
            ' A drawing without DocProperties has no title to compare, so it is skipped.
            If DocPropertiesWork Is Nothing Then
                Continue For
            End If
            If Title.Equals(DocPropertiesWork.Title) Then
                ResultDrawing = DrawingWork
                Exit For
            End If
        Next
        ' Nothing when no drawing matched.
        Return ResultDrawing
    End Function

End Class
