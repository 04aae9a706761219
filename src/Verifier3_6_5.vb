' Checks a bookmark named MeanBookMarkName. VerifyInner passes when the first text element of the
' paragraph holding the bookmark starts with MeanText. VerifyInnerMistake passes when the bookmark
' encloses no run and is the paragraph's first element after its properties. Both start from
' GetBookmarkStart, so only the first bookmark with that name is examined.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_6_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanBookMarkName As String = "重要"
    Private Const MeanText As String = "宿泊料、施設使用料は原則として無料です。"
    Protected Overrides Function VerifyInner() As Boolean

        Dim bk As BookmarkStart =
            GetBookmarkStart(WorkDocument, MeanBookMarkName)

        If bk Is Nothing Then
            Return False
        End If

        '段落取得
        Dim para As Paragraph =
            bk.Ancestors(Of Paragraph).FirstOrDefault

        ' Ancestors lists the nearest enclosing element first, so para is the paragraph that
        ' directly holds the bookmark start.
        If para Is Nothing Then
            Return False
        End If

        '段落中の文字列取得
        Dim texts As IEnumerable(Of Text) =
            para.Descendants(Of Text)()
        If texts Is Nothing Then
            Return False
        End If
        If texts.Count = 0 Then
            Return False
        End If

        '文字列解析(段落中の一部分でもOK)
        Dim target As Text =
            texts(0)
        If target Is Nothing Then
            Return False
        End If

        Dim workText As String =
            target.Text

        ' Only the first text element is read, so MeanText must open that single element;
        ' StartsWith lets more text follow it there.
        If Not workText.StartsWith(MeanText) Then
            Return False
        End If
        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim bk As BookmarkStart =
            GetBookmarkStart(WorkDocument, MeanBookMarkName)

        If bk Is Nothing Then
            Return False
        End If

        '段落取得
        Dim para As Paragraph =
            bk.Ancestors(Of Paragraph).FirstOrDefault
        If para Is Nothing Then
            Return False
        End If

        '終わりのブックマークを取得
        Dim bke As BookmarkEnd =
            para.Descendants(Of BookmarkEnd).FirstOrDefault(Function(b) b.Id.Value.Equals(bk.Id.Value))
        ' The end is searched for only inside this paragraph, so a bookmark that closes in a later
        ' paragraph fails.
        If bke Is Nothing Then
            Return False
        End If

        'ブックマークの範囲にランが存在しないことを確認する
        Dim sIdx As Integer =
            para.ChildElements.IndexOf(bk)
        Dim eIdx As Integer =
            para.ChildElements.IndexOf(bke)

        For i As Integer = sIdx To eIdx
            If TypeOf para.ChildElements(i) Is Run Then
                Return False
            End If
        Next

        '"ブックマークの範囲は最初のランの位置に移動されていない
        Dim firstR As DocumentFormat.OpenXml.OpenXmlElement =
            para.ChildElements.Where(Function(t) TypeOf t IsNot ParagraphProperties).First
        ' For children [pPr, bookmarkStart, bookmarkEnd, run], the first child that is not
        ' ParagraphProperties is the start, so the check passes; [pPr, run, bookmarkStart, ...]
        ' fails.
        If Not firstR.Equals(bk) Then
            Return False
        End If

        Return True
    End Function

    Private Function GetBookmarkStart(document As WordprocessingDocument, name As String) As BookmarkStart
        Return document.Document.MainDocumentPart.RootElement _
            .Descendants(Of BookmarkStart)() _
            .Where(Function(b) b.Name IsNot Nothing AndAlso b.Name.Value.Equals(name)) _
            .FirstOrDefault
    End Function

End Class
