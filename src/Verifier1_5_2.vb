' Checks that the paragraph holding the named bookmark still begins with the expected opening
' text, and that the paragraph where the bookmark ends still finishes with the expected closing
' text. VerifyInner finds the BookmarkStart by name, then the BookmarkEnd with the same Id, and
' tests the first Text element of the paragraph around each one. Any missing piece along the way
' gives False. Both helpers search the whole main document part and take the first match.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.5.2]“概要”ブックマークの段落を削除する
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanBookMarkName As String = "概要"
    ''' <summary>
    ''' Matched with StartsWith against only the first Text element of the paragraph, so this prefix
    ''' must sit inside one Text element.
    ''' </summary>
    Private Const MeanTextStart As String = "受講料は一律3,000円"
    ''' <summary>
    ''' Matched with EndsWith against the first Text element of the end paragraph, so the whole
    ''' suffix must fall in that one element.
    ''' </summary>
    Private Const MeanTextEnd As String = "各講座とも、お申込みの際に受講時の持ち物をご確認ください。"

    Protected Overrides Function VerifyInner() As Boolean

        Dim startMark = GetBookmarkStart(workDocument, MeanBookMarkName)
        If startMark Is Nothing Then
            Return False
        End If

        ' A bookmark start placed between paragraphs rather than inside one has no Paragraph
        ' ancestor and fails here.
        Dim aParagraphBaseBefore As Paragraph = startMark.Ancestors(Of Paragraph)().FirstOrDefault()
        If aParagraphBaseBefore Is Nothing Then
            Return False
        End If

        Dim aTexts = aParagraphBaseBefore.Descendants(Of Text)()

        If aTexts Is Nothing Then
            Return False
        End If
        If aTexts.Count = 0 Then
            Return False
        End If

        Dim aText = aTexts(0)
        If aText Is Nothing Then
            Return False
        End If

        If Not aText.Text.StartsWith(MeanTextStart) Then
            Return False
        End If

        ' The end is found by the start's Id, because a BookmarkEnd carries only an Id and no
        ' name.
        Dim endMark = GetBookmarkEnd(workDocument, startMark.Id)
        If endMark Is Nothing Then
            Return False
        End If

        '2015.04.10再度修正
        '"概要"ブックマークが配置されている段落の下の段落が直接
        '[1.6.1]で使用される表の上にある前提で修正で処理する
        '例）概要段落〜表の間に改ページ段落や空行段落等別段落が存在してない前提
        Dim bBookmarkEndParagraph As Paragraph = endMark.Ancestors(Of Paragraph)().FirstOrDefault()
        If bBookmarkEndParagraph Is Nothing Then
            ' When the end mark sits directly among paragraphs, the nearest earlier sibling
            ' paragraph is used: siblings before the mark are ordered by index, highest first. For
            ' parent children [P0, P1, BookmarkEnd, Table], P0 and P1 qualify and P1 is taken.
            bBookmarkEndParagraph = endMark.Parent.Elements(Of Paragraph).Where(Function(p)
                                                                                      Return (endMark.Parent.Elements().IndexOf(p) < endMark.Parent.Elements().IndexOf(endMark))
                                                                                  End Function).OrderByDescending(Function(p)
                                                                                                                      Return (endMark.Parent.Elements().IndexOf(p))
                                                                                                                  End Function).FirstOrDefault()
            If bBookmarkEndParagraph Is Nothing Then
                Return False
            End If
        End If

        Dim bTexts = bBookmarkEndParagraph.Descendants(Of Text)()

        If bTexts Is Nothing Then
            Return False
        End If
        If bTexts.Count = 0 Then
            Return False
        End If

        Dim bText = bTexts(0)
        If bText Is Nothing Then
            Return False
        End If

        If Not bText.Text.EndsWith(MeanTextEnd) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 指定された名前のブックマークの開始位置を取得する
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Private Function GetBookmarkStart(document As WordprocessingDocument, name As String) As BookmarkStart

        ' Bookmarks without a Name are skipped; String.Equals is ordinal, so the name must match
        ' exactly, including case.
        Return document.Document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Where(Function(b As BookmarkStart) b.Name IsNot Nothing AndAlso b.Name.Value.Equals(name)).FirstOrDefault()

    End Function

    ''' <summary>
    ''' 指定されたIDのブックマークの終了位置を取得する
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="id"></param>
    ''' <returns></returns>
    Private Function GetBookmarkEnd(document As WordprocessingDocument, id As StringValue) As BookmarkEnd

        ' Ids are compared as strings, and the first end with an equal Id in document order wins.
        Return document.Document.MainDocumentPart.RootElement.Descendants(Of BookmarkEnd)().Where(Function(b As BookmarkEnd) b.Id IsNot Nothing AndAlso b.Id.Value.Equals(id.Value)).FirstOrDefault()

    End Function
End Class
