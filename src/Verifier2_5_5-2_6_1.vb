' Checks a worked Word document against exercise requirements, with one verifier class per task;
' each overrides VerifyInner of AbstractWordprocessingDocumentVerifier and returns True only when
' all of its checks pass. Most classes first find a target paragraph in WorkDocument, either by
' its text or by a bookmark inside it, and return False as soon as that paragraph is missing or
' any check fails. Two classes compare values from WorkDocument with the same values in
' AnswerDocument: a picture's title and description, and the document comment. Formatting is
' judged by whether run property elements such as Italic or Bold are present, not by their
' attribute values.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing


Public Class Verifier2_5_5
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetText As String = "生活面でも次の項目をこころがけましょう。"
    Protected Overrides Function VerifyInner() As Boolean
        Dim paragraph As Paragraph = MyBase.WorkDocument.GetParagraph(TargetText, True, False, True)
        If paragraph Is Nothing Then
            Return False
        End If

		' Only runs with visible text are checked, so whitespace-only runs need no italic; with no
		' such runs the loop is skipped and the result is True.
		For Each targetRun As Run In paragraph.Elements(Of Run).Where(Function(ByVal r As Run) Not String.IsNullOrWhiteSpace(r.InnerText))
			' A run without properties cannot carry italic, so it fails the requirement.
			If targetRun.RunProperties Is Nothing Then
				Return False
			End If

			' Each run must be italic and carry no bold, underline or strike; for example, a run
			' with both Italic and Bold fails on the Bold branch.
			If targetRun.RunProperties.Elements(Of Italic).Count = 0 Then
				Return False
			ElseIf targetRun.RunProperties.Elements(Of Bold).Count <> 0 Then
				Return False
			ElseIf targetRun.RunProperties.Elements(Of Underline).Count <> 0 Then
				Return False
			ElseIf targetRun.RunProperties.Elements(Of Strike).Count <> 0 Then
				Return False
			End If

		Next

		Return True
	End Function

    ''' <summary>
    ''' Checks that italic did not spread beyond the target: runs with text in the paragraphs just
    ''' before and just after it must have no Italic element.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim paragraph As Paragraph = MyBase.WorkDocument.GetParagraph(TargetText, True, False, True)
        ' The paragraph's position in GetParagraphs gives its neighbours at paragraphIndex - 1 and
        ' paragraphIndex + 1.
        Dim paragraphIndex = MyBase.WorkDocument.GetParagraphs.IndexOf(paragraph)
        For Each targetRun As Run In MyBase.WorkDocument.GetParagraphs()(paragraphIndex - 1).Elements(Of Run).Where(Function(ByVal r As Run) Not String.IsNullOrWhiteSpace(r.InnerText))
            ' A run without properties has no italic, so it passes rather than fails.
            If targetRun.RunProperties Is Nothing Then
                Continue For
            End If

            If targetRun.RunProperties.Elements(Of Italic).Count <> 0 Then
                Return False
            End If
        Next

        For Each targetRun As Run In MyBase.WorkDocument.GetParagraphs()(paragraphIndex + 1).Elements(Of Run).Where(Function(ByVal r As Run) Not String.IsNullOrWhiteSpace(r.InnerText))
            If targetRun.RunProperties Is Nothing Then
                Continue For
            End If

            If targetRun.RunProperties.Elements(Of Italic).Count <> 0 Then
                Return False
            End If
        Next

        Return True
    End Function

End Class

''' <summary>
''' 2-5-6.ブックマークを操作する
''' </summary>
Public Class Verifier2_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    'チェック対象となるブックマーク名
    Const targetBookmarkName As String = "記事1"

    'チェック対象の図を取得する
    Protected Overloads Overrides Function VerifyInner() As Boolean

        ' Both documents are searched the same way, so the work document's picture is compared
        ' with the answer picture found under the same bookmark.
        Dim targetParagraph As Paragraph = GetParagraphByBookmarkName(MyBase.WorkDocument, targetBookmarkName)
        Dim answerParagraph As Paragraph = GetParagraphByBookmarkName(MyBase.AnswerDocument, targetBookmarkName)

        'チェック対象のブックマークが存在しない場合、エラー
        If targetParagraph Is Nothing Then
            Return False
        End If

        '"記事１"ブックマークを含む段落内にある図(Run)を取得する
        Dim targetDrawingRun As Run = targetParagraph.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Count <> 0)
        Dim answerDrawingRun As Run = answerParagraph.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Count <> 0)

        '図を取得できない場合、エラー
        If targetDrawingRun Is Nothing Then
            Return False
        End If

        '付値されているタイトル、説明を取得する
        Dim targetDocProperties As DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties = targetDrawingRun.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().FirstOrDefault
        Dim answerDocProperties As DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties = answerDrawingRun.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().FirstOrDefault
        'タイトルを取得できない場合、エラー
        If targetDocProperties Is Nothing Then
            Return False
        End If

        'タイトルを比較する
        If Not MyBase.IsSameVal_OpenXmlSimpleType(targetDocProperties.Title, answerDocProperties.Title, Nothing) Then
            Return False
        End If

        '説明文を比較する
        If Not MyBase.IsSameVal_OpenXmlSimpleType(targetDocProperties.Description, answerDocProperties.Description, Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the first paragraph with a BookmarkStart child whose name exactly matches
    ''' bookmarkName, or Nothing if there is none; bookmarks that are not direct children of a
    ''' paragraph are not found.
    ''' </summary>
    Private Function GetParagraphByBookmarkName(ByVal document As WordprocessingDocument, ByVal bookmarkName As String) As Paragraph
        Dim paragraphs As IEnumerable(Of Paragraph) = document.GetParagraphs
        Return paragraphs.FirstOrDefault(Function(t) t.Elements(Of BookmarkStart)().Where(Function(bookmark) bookmark.Name.Value.ToString = bookmarkName).Count <> 0)
    End Function
End Class

''' <summary>
''' 2-5-7.文書のプロパティ
''' </summary>
Public Class Verifier2_5_7
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim targetComment As String = MyBase.WorkDocument.Comment
        Dim answerComment As String = MyBase.AnswerDocument.Comment

        '解答の文書に付加されているコメントを取得できない場合、エラー
        If targetComment Is Nothing Then
            Return False
        End If

        ' Equals is case-sensitive, and a missing answer comment makes the result False.
        Return targetComment.Equals(answerComment)
    End Function
End Class

''' <summary>
''' 2-6-1.検索と置換機能を使用する
''' </summary>
Public Class Verifier2_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "焼成温度"

    Protected Overrides Function VerifyInner() As Boolean
        Dim paragraph As Paragraph = MyBase.WorkDocument.GetParagraph(TargetText, True, False, True)
        '検査対象が見つからなかった
        If paragraph Is Nothing Then
            Return False
        End If

        '置換対象が見つからない
        'ここでは、置換する前の文書での置換対象データが必要(変わっていると面倒)
        Dim targetRun As Run = paragraph.Elements(Of Run)().FirstOrDefault(Function(t) t.Descendants(Of Text)().FirstOrDefault?.Text = TargetText)
        If targetRun Is Nothing Then
           Return False
        End If

        '太字や下線などの影響がないことを確認する
        If Not targetRun.RunProperties?.Bold Is Nothing Then
            Return False
        End If

        '下線
        If Not targetRun.RunProperties?.Underline Is Nothing Then
           Return False
        End If

        Return True

    End Function

End Class
