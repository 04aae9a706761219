' Verifies paragraph formatting around the paragraph containing TargetText. The paragraph and its
' nearest previous and next sibling paragraphs are gathered from both documents and compared
' position by position. GetAroundParagraphByText builds the three-slot list and VerifyInner walks
' it. IsSameParagraphProperties compares justification and then hands paragraph-mark run
' properties to IsSameParagraphMarkRunProperties. Throughout, an element present on one side only
' fails, while absence on both sides counts as a match.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "標準体重×カロリー値＝一日に必要なカロリー"

	Protected Overrides Function VerifyInner() As Boolean
        '----------------------------------------------------
        'ユーザードキュメント、答えのファイル内の「標準体重×カロリー値＝一日に必要なカロリー」周辺にある3つ段落ずつを取得
        '----------------------------------------------------
        Dim workParagraphs As List(Of Paragraph) = GetAroundParagraphByText(Me.WorkDocument, TargetText, True)
        Dim answerParagraphs As List(Of Paragraph) = GetAroundParagraphByText(Me.AnswerDocument, TargetText, True)

        ' When the target text is not found in the work document, the helper returns Nothing
        ' rather than a list, so the check fails here.
        If workParagraphs Is Nothing Then Return False

        '----------------------------------------------------
        '取得した段落が一致するかを検証
        '----------------------------------------------------
        For i As Integer = 0 To workParagraphs.Count - 1
            Dim workParagraph As Paragraph = workParagraphs(i)
            Dim answerParagraph As Paragraph = answerParagraphs(i)

            ' Xor catches a neighbour that exists on only one side, for example a target that is
            ' the first paragraph in the work document but not in the answer.
            If workParagraph Is Nothing Xor answerParagraph Is Nothing Then Return False
            If workParagraph Is Nothing And answerParagraph Is Nothing Then Continue For

            Dim workParagraphProperties As ParagraphProperties = workParagraph.ParagraphProperties
            Dim answerParagraphProperties As ParagraphProperties = answerParagraph.ParagraphProperties

            ' The same presence rule applies to paragraph properties, and if neither paragraph has
            ' them, the pair passes with no further checks.
            If workParagraphProperties Is Nothing Xor answerParagraphProperties Is Nothing Then Return False

            If workParagraphProperties IsNot Nothing AndAlso answerParagraphProperties IsNot Nothing Then
                ' 同一のプロパティか検証
                If IsSameParagraphProperties(workParagraphProperties, answerParagraphProperties) = False Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when the text is not found. Otherwise it returns three entries, with a
    ''' missing previous or next paragraph stored as Nothing so that positions stay fixed. isLike is
    ''' passed through to GetParagraph unchanged.
    ''' </summary>
    Private Function GetAroundParagraphByText(ByVal document As WordprocessingDocument, ByVal text As String, ByVal isLike As Boolean) As List(Of Paragraph)
		Dim listOfParagraph As New List(Of Paragraph)

		Dim targetParagraph As Paragraph = document.GetParagraph(text, isLike, false, True)

        If targetParagraph Is Nothing Then Return Nothing

        ' PreviousSibling(Of Paragraph) skips non-paragraph siblings such as tables, so this entry
        ' is the nearest earlier paragraph under the same parent.
        If targetParagraph.PreviousSibling(Of Paragraph)() Is Nothing Then
            listOfParagraph.Add(Nothing)
        Else
            listOfParagraph.Add(targetParagraph.PreviousSibling(Of Paragraph))
        End If

        listOfParagraph.Add(targetParagraph)

        If targetParagraph.NextSibling(Of Paragraph)() Is Nothing Then
            listOfParagraph.Add(Nothing)
        Else
            listOfParagraph.Add(targetParagraph.NextSibling(Of Paragraph)())
        End If

		Return listOfParagraph
	End Function

    ''' <summary>
    ''' Compares justification first and paragraph-mark run formatting second, and the first
    ''' difference ends the comparison with False.
    ''' </summary>
    Private Function IsSameParagraphProperties(ByVal workParagraphProperties As ParagraphProperties, ByVal answerParagraphProperties As ParagraphProperties) As Boolean

        ' 配置のチェック
        If workParagraphProperties.Justification Is Nothing Xor answerParagraphProperties.Justification Is Nothing Then Return False
        If workParagraphProperties.Justification IsNot Nothing AndAlso answerParagraphProperties.Justification IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of JustificationValues))(workParagraphProperties.Justification.Val, answerParagraphProperties.Justification.Val, Nothing) Then Return False
        End If

        ' 段落記号の書式のぞれぞれ一致するかを検証
        If workParagraphProperties.ParagraphMarkRunProperties Is Nothing Xor answerParagraphProperties.ParagraphMarkRunProperties Is Nothing Then Return False
        If workParagraphProperties.ParagraphMarkRunProperties IsNot Nothing AndAlso answerParagraphProperties.ParagraphMarkRunProperties IsNot Nothing Then
            If IsSameParagraphMarkRunProperties(workParagraphProperties.ParagraphMarkRunProperties, answerParagraphProperties.ParagraphMarkRunProperties) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks bold, color, font size and underline of the paragraph mark in that order. For each,
    ''' presence on one side only fails and absence on both sides passes.
    ''' </summary>
    Private Function IsSameParagraphMarkRunProperties(ByVal workPMRPr As ParagraphMarkRunProperties, ByVal answerPMRPr As ParagraphMarkRunProperties) As Boolean
        Dim workBold As Bold = workPMRPr.Elements(Of Bold)().FirstOrDefault()
        Dim answerBold As Bold = answerPMRPr.Elements(Of Bold)().FirstOrDefault()

        ' 太字
        If workBold Is Nothing Xor answerBold Is Nothing Then Return False

        Dim workColor As Color = workPMRPr.Elements(Of Color)().FirstOrDefault()
        Dim answerColor As Color = answerPMRPr.Elements(Of Color)().FirstOrDefault()

        ' フォントの色がどちらも存在しているか判定
        If workColor Is Nothing Xor answerColor Is Nothing Then Return False

        If workColor IsNot Nothing AndAlso answerColor IsNot Nothing Then
            ' 直接指定による色
            If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workColor.Val, answerColor.Val, Nothing) Then Return False
            ' テーマの色
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then Return False
            ' テーマの色の濃淡
            If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workColor.ThemeShade, answerColor.ThemeShade, Nothing) Then Return False
        End If

        Dim workSz As FontSize = workPMRPr.Elements(Of FontSize)().FirstOrDefault()
        Dim answerSz As FontSize = answerPMRPr.Elements(Of FontSize)().FirstOrDefault()
        ' 文字のサイズがどちらも存在しているか判定
        If workSz Is Nothing Xor answerSz Is Nothing Then Return False

        ' 文字のサイズ
        If workSz IsNot Nothing AndAlso answerSz IsNot Nothing Then
            ' Sizes are stored in half-points, so a Val of 24 means 12 pt and must match the
            ' answer's string exactly.
            If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workSz.Val, answerSz.Val, Nothing) Then Return False
        End If

        Dim workUnderline As Underline = workPMRPr.Elements(Of Underline)().FirstOrDefault()
        Dim answerUnderline As Underline = answerPMRPr.Elements(Of Underline)().FirstOrDefault()

        ' 下線がどちらも存在しているか判定
        If workUnderline Is Nothing Xor answerUnderline Is Nothing Then Return False

        If workUnderline IsNot Nothing AndAlso answerUnderline IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of UnderlineValues))(workUnderline.Val, answerUnderline.Val, Nothing) Then Return False ' 下線の種類
            If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workUnderline.Color, answerUnderline.Color, Nothing) Then Return False ' 下線の色
        End If

        Return True
    End Function
End Class
