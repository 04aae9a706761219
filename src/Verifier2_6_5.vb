' Verifies line spacing and style definitions of a learner document against an answer document.
' VerifyInner first compares the spacing between lines of the two documents, then hands both style
' collections to IsSameCollection with IsSameStyle as the comparer. IsSameStyle ignores any style
' whose name is not in the shared StyleNames list. For listed styles it compares the name, base
' style, UI priority, selected paragraph properties and run properties. Two tolerances are keyed
' on the learner style's name: heading 1 may differ in spacing before, and heading 3 with its
' Japanese-named counterpart may differ in font size.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Built on first access and cached in the shared _StyleNames field, so every instance reads
    ''' one list. It holds English built-in style names alongside Japanese-named entries that end in
    ''' (文字), matched exactly as they appear in StyleName.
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
    ''' <summary>
    ''' Backing field for StyleNames, which stays Nothing until the property is first read.
    ''' </summary>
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
    ''' Only properties that answerStyle defines are compared, so formatting that answerStyle leaves unset may
    ''' differ freely.
    ''' </summary>
    Protected Overloads Function IsSameStyle(ByVal workStyle As Style, ByVal answerStyle As Style) As Boolean
        ' Styles outside StyleNames count as matching, so other styles never cause a failure. The
        ' lookup is case-sensitive because List.Contains uses default string equality.
        If Not StyleNames.Contains(workStyle.StyleName.Val.Value) Then Return True

        ' The names must match exactly, because the exceptions below are keyed on workStyle's name.
        If Not workStyle.StyleName.Val.Value = answerStyle.StyleName.Val.Value Then Return False
        ' Base style and UI priority are compared whether or not answerStyle sets them.
        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(workStyle.BasedOn, answerStyle.BasedOn) Then Return False
        If Not IsSameVal_OpenXmlLeafElement(Of UIPriority)(workStyle.UIPriority, answerStyle.UIPriority) Then Return False

        ' Paragraph-level properties are checked only when answerStyle has a paragraph properties
        ' element.
        If answerStyle.StyleParagraphProperties IsNot Nothing Then
            ' Within this block, KeepNext, KeepLines and OutlineLevel are compared even when the
            ' answer leaves that particular element unset.
            If Not IsSameVal_OpenXmlLeafElement(Of KeepNext)(workStyle.StyleParagraphProperties?.KeepNext, answerStyle.StyleParagraphProperties.KeepNext) Then Return False
            If Not IsSameVal_OpenXmlLeafElement(Of KeepLines)(workStyle.StyleParagraphProperties?.KeepLines, answerStyle.StyleParagraphProperties.KeepLines) Then Return False
            ' Spacing attributes are compared only when the answer's style has a spacing element.
            ' If the learner style lacks paragraph properties or spacing, the null-conditional
            ' chain passes Nothing to the comparison.
            If answerStyle.StyleParagraphProperties.SpacingBetweenLines IsNot Nothing Then
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.SpacingBetweenLines?.After, answerStyle.StyleParagraphProperties.SpacingBetweenLines.After) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.SpacingBetweenLines?.Before, answerStyle.StyleParagraphProperties.SpacingBetweenLines.Before) Then
                    ' A differing Before value is forgiven only for heading 1. For example,
                    ' heading 1 with Before 0 against the answer's 240 still passes, while heading
                    ' 2 with the same mismatch fails.
                    If Not "heading 1".Equals(workStyle.StyleName.Val.Value) Then Return False
                End If
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleParagraphProperties?.SpacingBetweenLines?.Line, answerStyle.StyleParagraphProperties.SpacingBetweenLines.Line) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of LineSpacingRuleValues))(workStyle.StyleParagraphProperties?.SpacingBetweenLines?.LineRule, answerStyle.StyleParagraphProperties.SpacingBetweenLines.LineRule) Then Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(Of OutlineLevel)(workStyle.StyleParagraphProperties?.OutlineLevel, answerStyle.StyleParagraphProperties.OutlineLevel) Then Return False
        End If
        If answerStyle.StyleRunProperties IsNot Nothing Then
            If answerStyle.StyleRunProperties.RunFonts IsNot Nothing Then
                ' When the answer defines RunFonts, all four theme font slots must match.
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(workStyle.StyleRunProperties?.RunFonts?.AsciiTheme, answerStyle.StyleRunProperties.RunFonts.AsciiTheme) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(workStyle.StyleRunProperties?.RunFonts?.ComplexScriptTheme, answerStyle.StyleRunProperties.RunFonts.ComplexScriptTheme) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(workStyle.StyleRunProperties?.RunFonts?.EastAsiaTheme, answerStyle.StyleRunProperties.RunFonts.EastAsiaTheme) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(workStyle.StyleRunProperties?.RunFonts?.HighAnsiTheme, answerStyle.StyleRunProperties.RunFonts.HighAnsiTheme) Then Return False
            End If
            If answerStyle.StyleRunProperties.Color IsNot Nothing Then
                ' When the answer defines Color, the theme colour, the shade and the explicit
                ' colour value must all match.
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workStyle.StyleRunProperties?.Color?.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties?.Color?.ThemeShade, answerStyle.StyleRunProperties.Color.ThemeShade) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties?.Color?.Val, answerStyle.StyleRunProperties.Color.Val) Then Return False
            End If
            ' A font size mismatch is forgiven only for heading 3 and 見出し 3 (文字), and every other
            ' listed style fails on a differing size.
            If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(workStyle.StyleRunProperties?.FontSize, answerStyle.StyleRunProperties.FontSize) Then
                If Not "heading 3".Equals(workStyle.StyleName.Val.Value) AndAlso Not "見出し 3 (文字)".Equals(workStyle.StyleName.Val.Value) Then Return False
            End If
            ' The complex-script size carries the same heading 3 exception, so both sizes may
            ' differ together.
            If Not IsSameVal_OpenXmlLeafElement(Of FontSizeComplexScript)(workStyle.StyleRunProperties?.FontSizeComplexScript, answerStyle.StyleRunProperties.FontSizeComplexScript) Then
                If Not "heading 3".Equals(workStyle.StyleName.Val.Value) AndAlso Not "見出し 3 (文字)".Equals(workStyle.StyleName.Val.Value) Then Return False
            End If
        End If

        Return True
    End Function

End Class
