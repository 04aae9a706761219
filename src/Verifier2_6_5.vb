Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Compares document line spacing and the formatting of the built-in styles listed in StyleNames.
''' </summary>
Public Class Verifier2_6_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Built on first use and shared by all instances. Styles whose names are not listed are
    ''' ignored.
    ''' </summary>
    Private Shared ReadOnly Property StyleNames As List(Of String)
        Get
            If _StyleNames Is Nothing Then
                _StyleNames = New List(Of String)
                _StyleNames.Add("heading 1")
                _StyleNames.Add("heading 2")
                _StyleNames.Add("heading 3")
                _StyleNames.Add("heading 4")
                _StyleNames.Add("heading 5")
                _StyleNames.Add("heading 6")
                _StyleNames.Add("heading 7")
                _StyleNames.Add("heading 8")
                _StyleNames.Add("heading 9")
                ' Names are compared exactly as stored in the style part, so these localized names
                ' are listed alongside the English ones.
                _StyleNames.Add("見出し 1 (文字)")
                _StyleNames.Add("見出し 2 (文字)")
                _StyleNames.Add("見出し 3 (文字)")
                _StyleNames.Add("見出し 4 (文字)")
                _StyleNames.Add("見出し 5 (文字)")
                _StyleNames.Add("見出し 6 (文字)")
                _StyleNames.Add("見出し 7 (文字)")
                _StyleNames.Add("見出し 8 (文字)")
                _StyleNames.Add("見出し 9 (文字)")
                _StyleNames.Add("caption")
                _StyleNames.Add("Title")
                _StyleNames.Add("表題 (文字)")
                _StyleNames.Add("Subtitle")
                _StyleNames.Add("副題 (文字)")
                _StyleNames.Add("Strong")
                _StyleNames.Add("Emphasis")
                _StyleNames.Add("No Spacing")
                _StyleNames.Add("Quote")
                _StyleNames.Add("引用文 (文字)")
                _StyleNames.Add("Intense Quote")
                _StyleNames.Add("引用文 2 (文字)")
                _StyleNames.Add("Subtle Emphasis")
                _StyleNames.Add("Intense Emphasis")
                _StyleNames.Add("Subtle Reference")
                _StyleNames.Add("Intense Reference")
                _StyleNames.Add("Book Title")
                _StyleNames.Add("TOC Heading")
            End If
            Return _StyleNames
        End Get
    End Property
    Private Shared _StyleNames As List(Of String)

    Protected Overrides Function VerifyInner() As Boolean
        '行間
        If Not IsSame( _
                WorkDocument.GetSpacingBetweenLines(), _
                AnswerDocument.GetSpacingBetweenLines()
            ) Then Return False
        'パラグラフ・文字列スタイル
        If Not IsSameCollection(Of Style)( _
            WorkDocument.GetStyles(), _
            AnswerDocument.GetStyles(), _
            AddressOf IsSameStyle _
        ) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Only properties that arg1 defines are compared, so formatting that arg1 leaves unset may
    ''' differ freely.
    ''' </summary>
    Protected Overloads Function IsSameStyle(ByVal arg0 As Style, ByVal arg1 As Style) As Boolean
        ' An unlisted style always counts as matching, so custom or unrelated styles never cause a
        ' failure.
        If Not StyleNames.Contains(arg0.StyleName.Val.Value) Then Return True

        ' The names must match exactly, because the exceptions below are keyed on arg0's name.
        If Not arg0.StyleName.Val.Value = arg1.StyleName.Val.Value Then Return False
        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(arg0.BasedOn, arg1.BasedOn) Then Return False
        If Not IsSameVal_OpenXmlLeafElement(Of UIPriority)(arg0.UIPriority, arg1.UIPriority) Then Return False

        ' Paragraph-level properties are checked only when arg1 has a paragraph properties
        ' element.
        If arg1.StyleParagraphProperties IsNot Nothing Then
            If Not IsSameVal_OpenXmlLeafElement(Of KeepNext)(arg0.StyleParagraphProperties?.KeepNext, arg1.StyleParagraphProperties.KeepNext) Then Return False
            If Not IsSameVal_OpenXmlLeafElement(Of KeepLines)(arg0.StyleParagraphProperties?.KeepLines, arg1.StyleParagraphProperties.KeepLines) Then Return False
            If arg1.StyleParagraphProperties.SpacingBetweenLines IsNot Nothing Then
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(arg0.StyleParagraphProperties?.SpacingBetweenLines?.After, arg1.StyleParagraphProperties.SpacingBetweenLines.After) Then Return False
                ' A different space-before is tolerated for heading 1 only. Any other listed style
                ' fails on it.
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(arg0.StyleParagraphProperties?.SpacingBetweenLines?.Before, arg1.StyleParagraphProperties.SpacingBetweenLines.Before) Then
                    If Not "heading 1".Equals(arg0.StyleName.Val.Value) Then Return False
                End If
                ' Line and LineRule are compared separately, because the same Line value means
                ' different spacing under different rules.
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(arg0.StyleParagraphProperties?.SpacingBetweenLines?.Line, arg1.StyleParagraphProperties.SpacingBetweenLines.Line) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of LineSpacingRuleValues))(arg0.StyleParagraphProperties?.SpacingBetweenLines?.LineRule, arg1.StyleParagraphProperties.SpacingBetweenLines.LineRule) Then Return False
            End If
            ' The outline level is what makes a style appear in a table of contents, so it must
            ' match.
            If Not IsSameVal_OpenXmlLeafElement(Of OutlineLevel)(arg0.StyleParagraphProperties?.OutlineLevel, arg1.StyleParagraphProperties.OutlineLevel) Then Return False
        End If
        If arg1.StyleRunProperties IsNot Nothing Then
            If arg1.StyleRunProperties.RunFonts IsNot Nothing Then
                ' Only the theme font slots are compared. Explicit font names are not checked.
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(arg0.StyleRunProperties?.RunFonts?.AsciiTheme, arg1.StyleRunProperties.RunFonts.AsciiTheme) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(arg0.StyleRunProperties?.RunFonts?.ComplexScriptTheme, arg1.StyleRunProperties.RunFonts.ComplexScriptTheme) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(arg0.StyleRunProperties?.RunFonts?.EastAsiaTheme, arg1.StyleRunProperties.RunFonts.EastAsiaTheme) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(arg0.StyleRunProperties?.RunFonts?.HighAnsiTheme, arg1.StyleRunProperties.RunFonts.HighAnsiTheme) Then Return False
            End If
            If arg1.StyleRunProperties.Color IsNot Nothing Then
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(arg0.StyleRunProperties?.Color?.ThemeColor, arg1.StyleRunProperties.Color.ThemeColor) Then Return False
                ' ThemeShade and Val are compared along with ThemeColor, so the same theme colour
                ' with a different shade fails.
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(arg0.StyleRunProperties?.Color?.ThemeShade, arg1.StyleRunProperties.Color.ThemeShade) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(arg0.StyleRunProperties?.Color?.Val, arg1.StyleRunProperties.Color.Val) Then Return False
            End If
            ' A font size difference is tolerated only for heading 3 and its localized linked
            ' style.
            If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(arg0.StyleRunProperties?.FontSize, arg1.StyleRunProperties.FontSize) Then
                If Not "heading 3".Equals(arg0.StyleName.Val.Value) AndAlso Not "見出し 3 (文字)".Equals(arg0.StyleName.Val.Value) Then Return False
            End If
            ' The complex-script size has the same heading 3 exception as FontSize above.
            If Not IsSameVal_OpenXmlLeafElement(Of FontSizeComplexScript)(arg0.StyleRunProperties?.FontSizeComplexScript, arg1.StyleRunProperties.FontSizeComplexScript) Then
                If Not "heading 3".Equals(arg0.StyleName.Val.Value) AndAlso Not "見出し 3 (文字)".Equals(arg0.StyleName.Val.Value) Then Return False
            End If
        End If

        Return True
    End Function

End Class
