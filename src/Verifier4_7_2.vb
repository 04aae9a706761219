' Grades a font change on a range of paragraphs, reading only the work document.
' GetTargetParagraphList returns every paragraph from the one holding targetStartText through the
' one holding targetEndText, by position in GetParagraphs. VerifyInner then checks three things.
' The paragraph just before the range must not start with MSPGothic. Every paragraph mark in the
' range must carry MSPGothic for Ascii, EastAsia and HighAnsi. Every run in the end paragraph that
' has no graphic must carry the same three fonts.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier4_7_2
	Inherits AbstractWordprocessingDocumentVerifier

    Private Const MSPGothic As String = "ＭＳ Ｐゴシック"
    Private Const targetStartText As String = "お電話でのお問い合わせ"
    Private Const targetEndText As String = "当日、利用開始前に所定の手続きを行っていただきます。"

    ''' <summary>
    ''' 内部のメソッドにおいて、各設問の評価を行います.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean

        Dim paragraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, targetStartText, targetEndText)?.ToList()

        ' A missing or empty range fails. This includes the case where the end paragraph comes
        ' before the start paragraph.
        If paragraphList Is Nothing OrElse paragraphList.Count <= 0 Then

            Return False

        End If

        ' startIndex places the first range paragraph in the full paragraph list, so the paragraph
        ' just before it can be checked.
        Dim startIndex As Integer = WorkDocument.GetParagraphs().IndexOf(paragraphList(0))
        Dim beforeParagraph As Paragraph = WorkDocument.GetParagraphs()(startIndex - 1)

        If beforeParagraph Is Nothing Then

            Return False

        End If

        ' Only the first RunFonts anywhere in the preceding paragraph is examined, and an Ascii of
        ' MSPGothic there means the font reaches outside the range. A missing RunFonts or Ascii
        ' passes.
        Dim prevFont As RunFonts = beforeParagraph.Descendants(Of RunFonts)().FirstOrDefault()
        If prevFont IsNot Nothing Then
            If prevFont.Ascii IsNot Nothing AndAlso prevFont.Ascii.Value.Equals(MSPGothic) Then
                Return False
            End If
        End If

        For Each p In paragraphList

            If p.ParagraphProperties Is Nothing Then

                Return False

            End If

            If p.ParagraphProperties.ParagraphMarkRunProperties Is Nothing Then

                Return False

            End If

            ' The paragraph mark's first RunFonts must name MSPGothic for all three of Ascii,
            ' EastAsia and HighAnsi, and a missing element or attribute fails.
            Dim runsFontsList = p.ParagraphProperties.ParagraphMarkRunProperties.Elements(Of RunFonts)()

            Dim fonts As RunFonts = runsFontsList.FirstOrDefault()

            If fonts Is Nothing Then

                Return False

            End If
            If fonts.Ascii Is Nothing OrElse Not fonts.Ascii.Value.Equals(MSPGothic) Then

                Return False

            End If

            If fonts.EastAsia Is Nothing OrElse Not fonts.EastAsia.Value.Equals(MSPGothic) Then

                Return False

            End If

            If fonts.HighAnsi Is Nothing OrElse Not fonts.HighAnsi.Value.Equals(MSPGothic) Then

                Return False

            End If

        Next

        '文末の処理
        Dim lastParagraph As Paragraph = WorkDocument.GetParagraph(targetEndText, True, False, True)
        ' Runs holding a drawing graphic are skipped, so images in the last paragraph are not held
        ' to the font rule. Only direct Run children are checked.
        Dim runIEnumerable = lastParagraph.Elements(Of Run)().Where(Function(r) r.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic)().FirstOrDefault() Is Nothing)
        For Each workRun In runIEnumerable

            If workRun.RunProperties Is Nothing Then
                Return False
            End If

            Dim fonts As RunFonts = workRun.RunProperties.RunFonts

            If fonts Is Nothing Then
                Return False
            End If
            If fonts Is Nothing Then
                Return False
            End If
            If fonts.Ascii Is Nothing OrElse Not fonts.Ascii.Value.Equals(MSPGothic) Then
                Return False
            End If

            If fonts.EastAsia Is Nothing OrElse Not fonts.EastAsia.Value.Equals(MSPGothic) Then
                Return False
            End If

            If fonts.HighAnsi Is Nothing OrElse Not fonts.HighAnsi.Value.Equals(MSPGothic) Then
                Return False
            End If
        Next

        '結果成功とする
        Return True

    End Function

    ''' <summary>
    ''' 対象範囲の段落情報取得
    ''' </summary>
    ''' <returns></returns>
    Private Function GetTargetParagraphList(document As WordprocessingDocument, startText As String, endText As String) As IEnumerable(Of Paragraph)

        '初めの段落インデックスを求める
        Dim startP As Paragraph = document.GetParagraph(startText, True, True, True)
        ' If either text is not found, Nothing is returned, and VerifyInner treats that as a
        ' failure.
        If startP Is Nothing Then Return Nothing
        Dim startIndex As Integer = document.GetParagraphs.IndexOf(startP)

        '終わりの段落インデックスを求める
        Dim lastP As Paragraph = document.GetParagraph(endText, True, True, True)
        If lastP Is Nothing Then Return Nothing
        Dim lastIndex = document.GetParagraphs.IndexOf(lastP)

        ' Keeps paragraphs whose index lies from startIndex to lastIndex inclusive. Example: a
        ' start at 10 and an end at 12 give paragraphs 10, 11 and 12.
        Return document.GetParagraphs().Where(Function(t) startIndex <= document.GetParagraphs().IndexOf(t) AndAlso Not document.GetParagraphs().IndexOf(t) > lastIndex)

    End Function

End Class
