' Decides whether a fixed list of named styles is formatted the same in the work document and the
' answer document. VerifyInner walks the StyleNames list, finds the style with each name on both
' sides, and passes each pair to IsSameStyle, which splits into a paragraph-properties comparison
' and a run-properties comparison. Every comparison uses one rule: an element must be present on
' both sides or absent on both, and when it is present its chosen attributes are compared through
' the base class helper IsSameVal_OpenXmlSimpleType. The first mismatch ends the whole check with
' False; True means every listed style agreed.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Overrides VerifyInner from AbstractWordprocessingDocumentVerifier. The base class supplies
''' WorkDocument, AnswerDocument, IsSameVal_OpenXmlSimpleType and IsSameParagraphBorders, which are
''' used below.
''' </summary>
Public Class Verifier5_5_1
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' Lists the names of the styles to compare. Names are matched exactly against each style's
    ''' StyleName value, so spelling, spaces and letter case must equal the stored name: "heading 1"
    ''' does not match "Heading 1". Because the list lives in a Static local of a Shared property,
    ''' every instance of this class uses the same list.
    ''' </summary>
    Private Shared ReadOnly Property StyleNames As List(Of String)
        Get
            Static names As List(Of String)
            ' The Static local keeps its value between calls, so the Adds below run only on the
            ' first access and later calls return the same list. Without this Nothing check, the
            ' list would be rebuilt on every access.
            If names Is Nothing Then
                names = New List(Of String)
                ' List order only decides which style is checked first. Any mismatch returns
                ' False, so the final result does not depend on the order.
                names.Add("Normal")
                names.Add("heading 1")
                names.Add("heading 2")
                names.Add("heading 3")
                names.Add("heading 4")
                names.Add("heading 5")
                names.Add("heading 6")
                names.Add("heading 7")
                names.Add("heading 8")
                names.Add("heading 9")
                names.Add("Default Paragraph Font")
                names.Add("Title")
                ' Names with the (文字) suffix are matched as literal strings, the same way as the
                ' English names.
                names.Add("表題 (文字)")
                names.Add("見出し 1 (文字)")
                names.Add("見出し 2 (文字)")
                names.Add("List Paragraph")
                names.Add("見出し 3 (文字)")
                names.Add("見出し 4 (文字)")
                names.Add("見出し 5 (文字)")
                names.Add("見出し 6 (文字)")
                names.Add("見出し 7 (文字)")
                names.Add("見出し 8 (文字)")
                names.Add("見出し 9 (文字)")
                names.Add("caption")
                names.Add("Subtitle")
                names.Add("副題 (文字)")
                names.Add("Strong")
                names.Add("Emphasis")
                names.Add("No Spacing")
                names.Add("Quote")
                names.Add("引用文 (文字)")
                names.Add("Intense Quote")
                names.Add("引用文 2 (文字)")
                names.Add("Subtle Emphasis")
                names.Add("Intense Emphasis")
                names.Add("Subtle Reference")
                names.Add("Intense Reference")
                names.Add("Book Title")
            End If
            Return names
        End Get
    End Property


    ''' <summary>
    ''' Returns True when each name in StyleNames is either missing from both documents or present
    ''' in both with matching paragraph and run formatting. For example, if "Title" exists only in
    ''' the answer document, the Xor check is True and the method returns False without looking at
    ''' later names. If "Book Title" is missing from both documents, that name is skipped.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workDocDefault As DocDefaults = Me.WorkDocument.Body.Descendants(Of DocDefaults)().FirstOrDefault()
        Dim answerDocDefault As DocDefaults = Me.AnswerDocument.Body.Descendants(Of DocDefaults)().FirstOrDefault()

        ' 対象ドキュメント内のスタイル名を取得
        Dim workStyles As IEnumerable(Of Style) = Me.WorkDocument.GetStyles()
        ' Both sequences are searched again for each style name, so each side is scanned once per
        ' entry in StyleNames.
        Dim answerStyles As IEnumerable(Of Style) = Me.AnswerDocument.GetStyles()

        ' スタイル名が一致している場合、書式が同一であること
        For Each styleName As String In StyleNames

            ' Styles without a StyleName element are passed over, and when several styles share a
            ' name only the first is compared. String.Equals here is ordinal and case-sensitive.
            Dim workStyle As Style = workStyles.FirstOrDefault(Function(s) s.StyleName IsNot Nothing AndAlso s.StyleName.Val.Value.Equals(styleName))
            Dim ansStyle As Style = answerStyles.FirstOrDefault(Function(s) s.StyleName IsNot Nothing AndAlso s.StyleName.Val.Value.Equals(styleName))

            ' 作問者側にない場合 OR 解答側にない場合 返す
            If (workStyle Is Nothing) Xor (ansStyle Is Nothing) Then
                Return False
            End If

            ' Both absent counts as agreement: a listed name does not have to exist, it only has
            ' to be consistent between the two documents.
            If workStyle Is Nothing AndAlso ansStyle Is Nothing Then
                Continue For
            End If

            ' Only a pair of present styles reaches this call, so IsSameStyle can read both
            ' arguments without checking them for Nothing.
            If IsSameStyle(workStyle, ansStyle) = False Then
                Return False
            End If

        Next


        ' Reached only when every listed name passed the checks above.
        Return True
    End Function

    Private Function IsSameDocDefaults(ByVal workDocDefaults As DocDefaults, ByVal answerDocDefaults As DocDefaults) As Boolean

        Dim workRPrBaseStyle As RunPropertiesBaseStyle = workDocDefaults.Descendants(Of RunPropertiesBaseStyle)().FirstOrDefault()
        Dim answerRPrBaseStyle As RunPropertiesBaseStyle = answerDocDefaults.Descendants(Of RunPropertiesBaseStyle)().FirstOrDefault()

        If (workRPrBaseStyle Is Nothing) Xor (answerRPrBaseStyle Is Nothing) Then
            Return False
        End If

        ' 文字カーニング
        If (workRPrBaseStyle.Kern Is Nothing) Xor (answerRPrBaseStyle.Kern Is Nothing) Then
            Return False
        End If
        If workRPrBaseStyle.Kern IsNot Nothing AndAlso answerRPrBaseStyle.Kern IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPrBaseStyle.Kern.Val, answerRPrBaseStyle.Kern.Val, Nothing)) Then
                Return False
            End If
        End If

        ' フォントサイズ
        If (workRPrBaseStyle.FontSize Is Nothing) Xor (answerRPrBaseStyle.FontSize Is Nothing) Then
            Return False
        End If
        If workRPrBaseStyle.FontSize IsNot Nothing AndAlso answerRPrBaseStyle.FontSize IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPrBaseStyle.FontSize.Val, answerRPrBaseStyle.FontSize.Val, Nothing)) Then
                Return False
            End If
        End If

        ' フォントサイズ
        If (workRPrBaseStyle.FontSizeComplexScript Is Nothing) Xor (answerRPrBaseStyle.FontSizeComplexScript Is Nothing) Then
            Return False
        End If
        If workRPrBaseStyle.FontSizeComplexScript IsNot Nothing AndAlso answerRPrBaseStyle.FontSizeComplexScript IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPrBaseStyle.FontSizeComplexScript.Val, answerRPrBaseStyle.FontSizeComplexScript.Val, Nothing)) Then
                Return False
            End If
        End If


        Dim workPPrBaseStyle As ParagraphPropertiesBaseStyle = workDocDefaults.Descendants(Of ParagraphPropertiesBaseStyle)().FirstOrDefault()
        Dim answerPPrBaseStyle As ParagraphPropertiesBaseStyle = answerDocDefaults.Descendants(Of ParagraphPropertiesBaseStyle)().FirstOrDefault()

        ' 行間
        If (workPPrBaseStyle.SpacingBetweenLines Is Nothing) Xor (answerPPrBaseStyle.SpacingBetweenLines Is Nothing) Then
            Return False
        End If
        If workPPrBaseStyle.SpacingBetweenLines IsNot Nothing AndAlso answerPPrBaseStyle.SpacingBetweenLines IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPrBaseStyle.SpacingBetweenLines.After, answerPPrBaseStyle.SpacingBetweenLines.After, Nothing)) Then
                Return False
            End If
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPrBaseStyle.SpacingBetweenLines.Line, answerPPrBaseStyle.SpacingBetweenLines.Line, Nothing)) Then
                Return False
            End If
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPrBaseStyle.SpacingBetweenLines.LineRule, answerPPrBaseStyle.SpacingBetweenLines.LineRule, Nothing)) Then
                Return False
            End If
        End If

        ' 配置
        If (workPPrBaseStyle.Justification Is Nothing) Xor (answerPPrBaseStyle.Justification Is Nothing) Then
            Return False
        End If
        If workPPrBaseStyle.Justification IsNot Nothing AndAlso answerPPrBaseStyle.Justification IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPrBaseStyle.Justification.Val, answerPPrBaseStyle.Justification.Val, Nothing)) Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares the paragraph block and then the run block of two non-null styles. The presence
    ''' rule applies to each block as well as to the attributes inside it, so a style with an empty
    ''' paragraph-properties element fails against one that has none, even though neither carries a
    ''' setting. Other parts of a style, such as its basedOn or next links, are not compared.
    ''' </summary>
    Private Function IsSameStyle(ByVal workStyle As Style, ByVal answerStyle As Style) As Boolean

        ' 段落書式
        If (workStyle.StyleParagraphProperties Is Nothing) Xor (answerStyle.StyleParagraphProperties Is Nothing) Then
            Return False
        End If
        ' When both blocks are present, the attribute-by-attribute comparison decides the result;
        ' when both are absent, this block is skipped and counts as a match.
        If workStyle.StyleParagraphProperties IsNot Nothing AndAlso answerStyle.StyleParagraphProperties IsNot Nothing Then
            If Not (IsSameStyleParagraphProperties(workStyle.StyleParagraphProperties, answerStyle.StyleParagraphProperties)) Then
                Return False
            End If
        End If


        ' 文字書式
        If (workStyle.StyleRunProperties Is Nothing) Xor (answerStyle.StyleRunProperties Is Nothing) Then
            Return False
        End If
        If workStyle.StyleRunProperties IsNot Nothing AndAlso answerStyle.StyleRunProperties IsNot Nothing Then
            If Not (IsSameStyleRunProperties(workStyle.StyleRunProperties, answerStyle.StyleRunProperties)) Then
                Return False
            End If
        End If

        ' Both blocks agreed, or both were absent on each side.
        Return True
    End Function

    ''' <summary>
    ''' 段落書式が一致するかを返します.
    ''' </summary>
    Private Function IsSameStyleParagraphProperties(ByVal workPPr As StyleParagraphProperties, ByVal answerPPr As StyleParagraphProperties) As Boolean

        ' 孤立の回避
        If (workPPr.WidowControl Is Nothing) Xor (answerPPr.WidowControl Is Nothing) Then
            ' Each child element follows the same two steps. The Xor rejects a pair where only one
            ' side has the element, and the IsNot Nothing block then compares its attributes. For
            ' example, WidowControl present in the work style but absent in the answer style
            ' returns False here.
            Return False
        End If
        If workPPr.WidowControl IsNot Nothing AndAlso answerPPr.WidowControl IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.WidowControl.Val, answerPPr.WidowControl.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 配置
        If (workPPr.Justification Is Nothing) Xor (answerPPr.Justification Is Nothing) Then
            Return False
        End If
        If workPPr.Justification IsNot Nothing AndAlso answerPPr.Justification IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.Justification.Val, answerPPr.Justification.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 次の段落と分離しない
        If (workPPr.KeepNext Is Nothing) Xor (answerPPr.KeepNext Is Nothing) Then
            Return False
        End If
        If workPPr.KeepNext IsNot Nothing AndAlso answerPPr.KeepNext IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.KeepNext.Val, answerPPr.KeepNext.Val, Nothing)) Then
                Return False
            End If
        End If

        ' アウトラインレベル
        If (workPPr.OutlineLevel Is Nothing) Xor (answerPPr.OutlineLevel Is Nothing) Then
            Return False
        End If
        If workPPr.OutlineLevel IsNot Nothing AndAlso answerPPr.OutlineLevel IsNot Nothing Then
            ' OutlineLevel is compared by its Val, so heading styles whose levels differ fail even
            ' when everything else matches.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.OutlineLevel.Val, answerPPr.OutlineLevel.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 行間隔
        If (workPPr.SpacingBetweenLines Is Nothing) Xor (answerPPr.SpacingBetweenLines Is Nothing) Then
            Return False
        End If
        If workPPr.SpacingBetweenLines IsNot Nothing AndAlso answerPPr.SpacingBetweenLines IsNot Nothing Then
            ' Only the After and Before spacing are compared, together with their auto-spacing and
            ' line-unit forms. The Line and LineRule attributes are not read, so styles that
            ' differ only in line height still pass this block.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.After, answerPPr.SpacingBetweenLines.After, Nothing)) Then
                Return False
            End If

            ' AfterAutoSpacing and AfterLines are compared as well as After, because the auto and
            ' line-unit forms can set the same gap independently of the twip value.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.AfterAutoSpacing, answerPPr.SpacingBetweenLines.AfterAutoSpacing, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.AfterLines, answerPPr.SpacingBetweenLines.AfterLines, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.Before, answerPPr.SpacingBetweenLines.Before, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.BeforeAutoSpacing, answerPPr.SpacingBetweenLines.BeforeAutoSpacing, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.SpacingBetweenLines.BeforeLines, answerPPr.SpacingBetweenLines.BeforeLines, Nothing)) Then
                Return False
            End If
        End If

        ' インデント
        If (workPPr.Indentation Is Nothing) Xor (answerPPr.Indentation Is Nothing) Then
            Return False
        End If
        If workPPr.Indentation IsNot Nothing AndAlso answerPPr.Indentation IsNot Nothing Then
            ' Indentation compares Left, Right and their character-unit forms only. FirstLine,
            ' Hanging, Start and End are not read, so differences in those attributes pass.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.Indentation.Left, answerPPr.Indentation.Left, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.Indentation.LeftChars, answerPPr.Indentation.LeftChars, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.Indentation.Right, answerPPr.Indentation.Right, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workPPr.Indentation.RightChars, answerPPr.Indentation.RightChars, Nothing)) Then
                Return False
            End If
        End If

        ' 段落罫線
        If Not (Me.IsSameParagraphBorders(workPPr.ParagraphBorders, answerPPr.ParagraphBorders)) Then
            Return False
        End If

        ' Reached only when every compared paragraph element passed.
        Return True
    End Function

    ''' <summary>
    ''' 左ボックスの「文字の書式」のグループ内にある項目が一致するかを返します.
    ''' </summary>
    Private Function IsSameStyleRunProperties(ByVal workRPr As StyleRunProperties, ByVal answerRPr As StyleRunProperties) As Boolean

        ' 色
        If (workRPr.Color Is Nothing) Xor (answerRPr.Color Is Nothing) Then
            ' Same rule as the paragraph checks: a style that sets any of these run elements on
            ' only one side fails at once.
            Return False
        End If
        If workRPr.Color IsNot Nothing AndAlso answerRPr.Color IsNot Nothing Then
            ' 標準の色
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Color.Val, answerRPr.Color.Val, Nothing)) Then
                Return False
            End If

            ' テーマの色
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Color.ThemeColor, answerRPr.Color.ThemeColor, Nothing)) Then
                Return False
            End If

            ' 色の明度
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Color.ThemeShade, answerRPr.Color.ThemeShade, Nothing)) Then
                Return False
            End If

            ' 色の濃淡
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Color.ThemeTint, answerRPr.Color.ThemeTint, Nothing)) Then
                Return False
            End If
        End If

        ' 小文字
        If (workRPr.SmallCaps Is Nothing) Xor (answerRPr.SmallCaps Is Nothing) Then
            Return False
        End If
        If workRPr.SmallCaps IsNot Nothing AndAlso answerRPr.SmallCaps IsNot Nothing Then
            ' Each toggle such as SmallCaps is compared by its Val attribute once both sides have
            ' the element.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.SmallCaps.Val, answerRPr.SmallCaps.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 間隔（文字間隔）
        If (workRPr.Spacing Is Nothing) Xor (answerRPr.Spacing Is Nothing) Then
            Return False
        End If
        If workRPr.Spacing IsNot Nothing AndAlso answerRPr.Spacing IsNot Nothing Then
            ' This is the run's character spacing, which is separate from the paragraph
            ' SpacingBetweenLines checked earlier.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Spacing.Val, answerRPr.Spacing.Val, Nothing)) Then
                Return False
            End If
        End If

        ' フォントサイズ
        If (workRPr.FontSize Is Nothing) Xor (answerRPr.FontSize Is Nothing) Then
            Return False
        End If
        If workRPr.FontSize IsNot Nothing AndAlso answerRPr.FontSize IsNot Nothing Then
            ' FontSize and FontSizeComplexScript are separate elements and are compared
            ' independently. If both styles set sz to 24 half-points (12 pt) but only one sets
            ' szCs, the pair passes this check and fails at the next one.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.FontSize.Val, answerRPr.FontSize.Val, Nothing)) Then
                Return False
            End If
        End If

        ' フォントサイズ（CS）
        If (workRPr.FontSizeComplexScript Is Nothing) Xor (answerRPr.FontSizeComplexScript Is Nothing) Then
            Return False
        End If
        If workRPr.FontSizeComplexScript IsNot Nothing AndAlso answerRPr.FontSizeComplexScript IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.FontSizeComplexScript.Val, answerRPr.FontSizeComplexScript.Val, Nothing)) Then
                Return False
            End If
        End If

        ' フォントのグループ
        If (workRPr.RunFonts Is Nothing) Xor (answerRPr.RunFonts Is Nothing) Then
            Return False
        End If
        If workRPr.RunFonts IsNot Nothing AndAlso answerRPr.RunFonts IsNot Nothing Then
            ' Only AsciiTheme, Ascii and ComplexScriptTheme are compared. HighAnsi, EastAsia and
            ' ComplexScript font names and their other theme forms are not read, so differences in
            ' those fonts do not fail the check.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.RunFonts.AsciiTheme, answerRPr.RunFonts.AsciiTheme, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.RunFonts.Ascii, answerRPr.RunFonts.Ascii, Nothing)) Then
                Return False
            End If

            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.RunFonts.ComplexScriptTheme, answerRPr.RunFonts.ComplexScriptTheme, Nothing)) Then
                Return False
            End If
        End If

        ' 太字
        If (workRPr.Bold Is Nothing) Xor (answerRPr.Bold Is Nothing) Then
            Return False
        End If
        If workRPr.Bold IsNot Nothing AndAlso answerRPr.Bold IsNot Nothing Then
            ' Bold and BoldComplexScript, like Italic and ItalicComplexScript below, are separate
            ' elements and each is held to the presence rule on its own.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Bold.Val, answerRPr.Bold.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 太字（Cs）
        If (workRPr.BoldComplexScript Is Nothing) Xor (answerRPr.BoldComplexScript Is Nothing) Then
            Return False
        End If
        If workRPr.BoldComplexScript IsNot Nothing AndAlso answerRPr.BoldComplexScript IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.BoldComplexScript.Val, answerRPr.BoldComplexScript.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 斜体
        If (workRPr.Italic Is Nothing) Xor (answerRPr.Italic Is Nothing) Then
            Return False
        End If
        If workRPr.Italic IsNot Nothing AndAlso answerRPr.Italic IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Italic.Val, answerRPr.Italic.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 斜体（Cs）
        If (workRPr.ItalicComplexScript Is Nothing) Xor (answerRPr.ItalicComplexScript Is Nothing) Then
            Return False
        End If
        If workRPr.ItalicComplexScript IsNot Nothing AndAlso answerRPr.ItalicComplexScript IsNot Nothing Then
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.ItalicComplexScript.Val, answerRPr.ItalicComplexScript.Val, Nothing)) Then
                Return False
            End If
        End If

        ' すべて英大文字
        If (workRPr.Caps Is Nothing) Xor (answerRPr.Caps Is Nothing) Then
            Return False
        End If
        If workRPr.Caps IsNot Nothing AndAlso answerRPr.Caps IsNot Nothing Then
            ' Caps uses the same presence rule and Val comparison as SmallCaps. The two elements
            ' are checked independently.
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Caps.Val, answerRPr.Caps.Val, Nothing)) Then
                Return False
            End If
        End If

        ' 下線
        If (workRPr.Underline Is Nothing) Xor (answerRPr.Underline Is Nothing) Then
            Return False
        End If
        If workRPr.Underline IsNot Nothing AndAlso answerRPr.Underline IsNot Nothing Then
            ' 種類
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Underline.Val, answerRPr.Underline.Val, Nothing)) Then
                Return False
            End If

            ' 色( テーマの色 )
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Underline.ThemeColor, answerRPr.Underline.ThemeColor, Nothing)) Then
                Return False
            End If

            ' テーマの色の明度
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Underline.ThemeShade, answerRPr.Underline.ThemeShade, Nothing)) Then
                Return False
            End If

            ' テーマの色の濃淡
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Underline.ThemeTint, answerRPr.Underline.ThemeTint, Nothing)) Then
                Return False
            End If

            ' 色
            If Not (Me.IsSameVal_OpenXmlSimpleType(workRPr.Underline.Color, answerRPr.Underline.Color, Nothing)) Then
                Return False
            End If
        End If


        ' Reached only when every compared run element passed.
        Return True
    End Function

End Class
