' Checks that the title text in the work document carries the same character effects as in the
' answer document. VerifyInner finds the paragraph holding targetText in each document, and
' IsSameTextEffect picks the run whose first Text element reads exactly targetText. IsSameRun then
' compares that run's properties: font hint, bold, color, both font sizes, the text outline and
' the 3D settings, passing the last two to IsSameTextOutlineEffect and IsSameProperties3D. Every
' step returns False at the first difference, so the order of checks only decides which mismatch
' ends the comparison. IsSameParagraphMarkRunProperties applies the same property checks to a
' paragraph mark's run properties.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>いも掘りのご案内</summary>
Public Class Verifier2_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' A run is matched by exact equality with its first Text child, so the whole title must sit in
    ''' one text element; a title split across several runs or text elements is not found.
    ''' </summary>
    Private targetText As String = "いも堀り会のご案内"

    ''' <summary>
    ''' Both documents are searched with the same arguments so that the two paragraphs correspond,
    ''' and only the text-effect comparison decides the result.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraph = WorkDocument.GetParagraph(targetText, False, False, True)
        Dim answerParagraph = AnswerDocument.GetParagraph(targetText, False, False, True)

        '段落設定
        If Not IsSameTextEffect(workParagraph, answerParagraph) Then Return False


        Return True
    End Function

    ''' <summary>
    ''' Looks for the first run in each paragraph whose first Text element equals targetText. A
    ''' missing work run fails at once, but the answer run is passed to IsSameRun with no check of
    ''' its own.
    ''' </summary>
    Private Function IsSameTextEffect(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
        Dim workRun = (workParagraph.Elements(Of Run)()).FirstOrDefault(Function(t) (t.Elements(Of Text)()).FirstOrDefault()?.InnerText = targetText)
        Dim answerRun = (answerParagraph.Elements(Of Run)()).FirstOrDefault(Function(t) (t.Elements(Of Text)()).FirstOrDefault()?.InnerText = targetText)
        If workRun Is Nothing Then Return False

        '段落内の文字列設定

        If Not IsSameRun(workRun, answerRun) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Runs the same property checks in the same order as IsSameRun, but finds each property as the
    ''' first child element of its type instead of through typed accessors. Both arguments must be
    ''' set, because there is no early return for absent property sets.
    ''' </summary>
    Private Function IsSameParagraphMarkRunProperties(workParagraphMarkRunProperties As ParagraphMarkRunProperties,
                               answerParagraphMarkRunProperties As ParagraphMarkRunProperties) As Boolean

        '太字
        Dim workBold = workParagraphMarkRunProperties.Elements(Of Bold).FirstOrDefault()
        Dim answerBold = answerParagraphMarkRunProperties.Elements(Of Bold).FirstOrDefault()
        ' Xor fails when exactly one side has the element; when both have it, their Val attributes
        ' are compared next.
        If (workBold Is Nothing) Xor (answerBold Is Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workBold.Val, answerBold.Val, Nothing) Then Return False

        '色
        Dim workColor = workParagraphMarkRunProperties.Elements(Of Color).FirstOrDefault()
        Dim answerColor = answerParagraphMarkRunProperties.Elements(Of Color).FirstOrDefault()

        If (workColor Is Nothing) Xor (answerColor Is Nothing) Then Return False
        ' The theme reference and the explicit Val are compared separately, so the two colors must
        ' agree on both.
        If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val, Nothing) Then Return False

        'フォントの大きさ
        Dim workFontSize = workParagraphMarkRunProperties.Elements(Of FontSize).FirstOrDefault()
        Dim answerFontSize = answerParagraphMarkRunProperties.Elements(Of FontSize).FirstOrDefault()

        If (workFontSize Is Nothing) Xor (answerFontSize Is Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workFontSize.Val, answerFontSize.Val, Nothing) Then Return False

        'フォントの大きさ（複雑なスクリプト用）
        Dim workComplexScriptFontSize = workParagraphMarkRunProperties.Elements(Of FontSizeComplexScript).FirstOrDefault()
        Dim answerComplexScriptFontSize = answerParagraphMarkRunProperties.Elements(Of FontSizeComplexScript).FirstOrDefault()

        If (workComplexScriptFontSize Is Nothing) Xor (answerComplexScriptFontSize Is Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workComplexScriptFontSize.Val, answerComplexScriptFontSize.Val, Nothing) Then Return False

        '文字の輪郭
        Dim workTextOutline = workParagraphMarkRunProperties.Elements(Of TextOutlineEffect).FirstOrDefault()
        Dim answerTextOutline = answerParagraphMarkRunProperties.Elements(Of TextOutlineEffect).FirstOrDefault()

        If (workTextOutline Is Nothing) Xor (answerTextOutline Is Nothing) Then Return False
        If Not IsSameTextOutlineEffect(workTextOutline, answerTextOutline) Then Return False

        '図形の奥行き
        Dim work3D = workParagraphMarkRunProperties.Elements(Of Properties3D).FirstOrDefault()
        Dim answer3D = answerParagraphMarkRunProperties.Elements(Of Properties3D).FirstOrDefault()

        If (work3D Is Nothing) Xor (answer3D Is Nothing) Then Return False
        If Not IsSameProperties3D(work3D, answer3D) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Two runs with no RunProperties count as equal, and a run that has them fails against one
    ''' that does not. Otherwise each property below is compared in turn, and the first mismatch
    ''' returns False.
    ''' </summary>
    Private Function IsSameRun(workRun As Run, answerRun As Run) As Boolean
        Dim workRunProperties = workRun.Elements(Of RunProperties)().FirstOrDefault()
        Dim answerRunProperties = answerRun.Elements(Of RunProperties)().FirstOrDefault()

        'RunPropertyのAdvancedettings→Font TypeSettingーHint
        If (workRunProperties Is Nothing) Xor (answerRunProperties Is Nothing) Then Return False
        ' And evaluates both sides, but once the Xor check has passed, both sides are either
        ' Nothing or set, so this returns True only for two runs with no properties.
        If (workRunProperties Is Nothing) And (answerRunProperties Is Nothing) Then Return True
        ' The ?. operator yields Nothing when a run has no RunFonts element, so the comparison
        ' gets Nothing instead of throwing.
        If Not IsSameVal_OpenXmlSimpleType(workRunProperties.RunFonts?.Hint, answerRunProperties.RunFonts?.Hint, Nothing) Then Return False

        '太字
        Dim workBold = workRunProperties.Bold
        Dim answerBold = answerRunProperties.Bold
        ' Each property below follows the same pattern: Xor fails when only one run has the
        ' element, then the element's attributes are compared.
        If (workBold Is Nothing) Xor (answerBold Is Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workBold.Val, answerBold.Val, Nothing) Then Return False

        '色
        Dim workColor = workRunProperties.Color
        Dim answerColor = answerRunProperties.Color
        If (workColor Is Nothing) Xor (answerColor Is Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val, Nothing) Then Return False

        'フォントの大きさ
        Dim workFontSize = workRunProperties.FontSize
        Dim answerFontSize = answerRunProperties.FontSize
        If (workFontSize Is Nothing) Xor (answerFontSize Is Nothing) Then Return False
        ' FontSize is stored in half-points, so a Val of 24 means 12 pt; the value must match
        ' exactly.
        If Not IsSameVal_OpenXmlSimpleType(workFontSize.Val, answerFontSize.Val, Nothing) Then Return False

        'フォントの大きさ（複雑なスクリプト用）
        Dim workComplexScriptFontSize = workRunProperties.FontSizeComplexScript
        Dim answerComplexScriptFontSize = answerRunProperties.FontSizeComplexScript
        If (workComplexScriptFontSize Is Nothing) Xor (answerComplexScriptFontSize Is Nothing) Then Return False
        ' The complex-script size is a separate element from FontSize, so a run can match on one
        ' size and still fail on the other.
        If Not IsSameVal_OpenXmlSimpleType(workComplexScriptFontSize.Val, answerComplexScriptFontSize.Val, Nothing) Then Return False

        '文字の輪郭
        Dim workTextOutline = workRunProperties.TextOutlineEffect
        Dim answerTextOutline = answerRunProperties.TextOutlineEffect
        If (workTextOutline Is Nothing) Xor (answerTextOutline Is Nothing) Then Return False
        If Not IsSameTextOutlineEffect(workTextOutline, answerTextOutline) Then Return False

        '図形の奥行き
        Dim work3D = workRunProperties.Properties3D
        Dim answer3D = answerRunProperties.Properties3D
        If (work3D Is Nothing) Xor (answer3D Is Nothing) Then Return False
        If Not IsSameProperties3D(work3D, answer3D) Then Return False


        Return True

    End Function

    '文字の輪郭
    Private Function IsSameTextOutlineEffect(workTextOutline As TextOutlineEffect, answerTextOutline As TextOutlineEffect) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.Alignment, answerTextOutline.Alignment, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.CapType, answerTextOutline.CapType, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.Compound, answerTextOutline.Compound, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workTextOutline.LineWidth, answerTextOutline.LineWidth, Nothing) Then Return False

        Dim workNoFillEmpty = workTextOutline.Elements(Of NoFillEmpty)().FirstOrDefault()
        Dim answerNoFillEmpty = answerTextOutline.Elements(Of NoFillEmpty)().FirstOrDefault()
        If (workNoFillEmpty Is Nothing) Xor (answerNoFillEmpty Is Nothing) Then Return False

        Dim workPresetLineDashProperties = workTextOutline.Elements(Of PresetLineDashProperties)().FirstOrDefault()
        Dim answerPresetLineDashProperties = answerTextOutline.Elements(Of PresetLineDashProperties)().FirstOrDefault()
        If (workPresetLineDashProperties Is Nothing) Xor (answerPresetLineDashProperties Is Nothing) Then Return False
        ' Besides being present on both sides, the dash preset must also have the same Val.
        If Not IsSameVal_OpenXmlSimpleType(workPresetLineDashProperties.Val, answerPresetLineDashProperties.Val, Nothing) Then Return False

        Dim workRoundEmpty = workTextOutline.Elements(Of RoundEmpty)().FirstOrDefault()
        Dim answerRoundEmpty = answerTextOutline.Elements(Of RoundEmpty)().FirstOrDefault()
        If (workRoundEmpty Is Nothing) Xor (answerRoundEmpty Is Nothing) Then Return False

        Return True
    End Function

    '図形の奥行き
    Private Function IsSameProperties3D(workProperties3D As Properties3D, answerProperties3D As Properties3D) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.PresetMaterialType, answerProperties3D.PresetMaterialType, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ExtrusionHeight, answerProperties3D.ExtrusionHeight, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ContourWidth, answerProperties3D.ContourWidth, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workProperties3D.ContourColor?.SchemeColor?.Val,
                                           answerProperties3D.ContourColor?.SchemeColor?.Val, Nothing) Then Return False

        Dim workLuminanceModulation = workProperties3D.ContourColor?.SchemeColor?.Elements(Of LuminanceModulation)().FirstOrDefault()
        Dim answerLuminanceModulation = answerProperties3D.ContourColor?.SchemeColor?.Elements(Of LuminanceModulation)().FirstOrDefault()
        ' In DrawingML, luminance modulation is in thousandths of a percent, so 75000 means the
        ' scheme color scaled to 75 percent brightness.
        If (Not IsSameVal_OpenXmlSimpleType(workLuminanceModulation?.Val, answerLuminanceModulation?.Val, Nothing)) Then Return False

        Return True
    End Function
End Class
