' Checks a Wordprocessing task by comparing the work document with the answer document.
' VerifyInner finds the graphic data holding a text box in each, then hands it to
' IsSameGraphicData, which checks shape and outline settings and passes the text box parts to
' IsSameAustinTextBox and IsSameColor. VerifyInner then checks the work anchor's horizontal and
' vertical position against fixed EMU windows, and checks that the shape's paragraph comes after a
' titled table. Any failing step returns False at once. Work-side elements are null-checked, while
' the answer document is expected to contain each matching element.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports Anchor = DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor

Public Class Verifier4_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    'オートシェイプ標準の水平方向の余白からのオフセットは225000EMU、水平方向のページからのオフセットは3225000EMU、垂直方向のオフセットは1770380EMUだったはず
    Const HorizontalMarginOffset As Integer = 225000
    ''' <summary>
    ''' Centre of a ±100000 EMU window, so an accepted page-relative horizontal offset lies between
    ''' 3125000 and 3325000.
    ''' </summary>
    Const HorizontalPageOffset As Integer = 3225000
    ''' <summary>
    ''' Used with ±50000 when the vertical frame matches the answer (1720380 to 1820380), and with
    ''' ±100000 in the paragraph-relative branch (1670380 to 1870380).
    ''' </summary>
    Const VerticalOffset As Integer = 1770380

    'ワードパッドだと、HorizontalPageOffsetは約3000000EMUぶんのずれが生じる&VerticalOffsetは約714375EMUぶんのずれが生じる
    Const VerticalOffsetReal As Integer = 2484755

    'オートシェイプ内テキストの文字列
    Const InnerText As String = "世界遺産を守ろう"

    ''' <summary>
    ''' The first table whose run text exactly equals this string marks the position the shape
    ''' paragraph must follow.
    ''' </summary>
    Const FirstPageLastTableTitle As String = "日本の文化遺産"

    ''' <summary>
    ''' Runs shape equality first, then the horizontal and vertical anchor checks, then the
    ''' body-order check; the order matters because later steps reuse the graphic data found first.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        'オートシェイプデータを取り出す
        Dim workGraphicData = GetGraphicDataWithTextBox(WorkDocument)
        ' Only the work side is null-checked here; the answer document is expected to contain such
        ' a drawing.
        If workGraphicData Is Nothing Then Return False
        Dim answerGraphicData = GetGraphicDataWithTextBox(AnswerDocument)

        If IsSameGraphicData(workGraphicData, answerGraphicData) = False Then
            Return False
        End If

        ' The anchor is looked up inside the enclosing AlternateContent wrapper, so a drawing not
        ' wrapped that way fails.
        Dim workAlternateContents = workGraphicData.Ancestors(Of AlternateContent)()
        If workAlternateContents.Count = 0 Then Return False
        Dim workAlternateContent = workAlternateContents.ElementAtOrDefault(0)
        Dim ansAlternateContent = answerGraphicData.Ancestors(Of AlternateContent)().FirstOrDefault()

        Dim workAnchors = workAlternateContent.Descendants(Of Anchor)()
        If workAnchors.Count = 0 Then Return False
        Dim workAnchor = workAnchors.FirstOrDefault()
        Dim ansAnchor = ansAlternateContent.Descendants(Of Anchor)().FirstOrDefault()
        Dim workAnchorHorizontalPosition = workAnchor.HorizontalPosition
        If workAnchorHorizontalPosition Is Nothing Then Return False
        Dim ansAnchorHorizontalPosition = ansAnchor.HorizontalPosition
        '①オートシェイプは、文章の上に追加され、余白からの左オフセットは、「0.25」インチ
        If IsSameVal_OpenXmlSimpleType(workAnchorHorizontalPosition.RelativeFrom, ansAnchorHorizontalPosition.RelativeFrom, Nothing) Then
            ' Same reference frame as the answer: an equal alignment passes outright,
            ' otherwise the work must use a numeric offset in range instead of an alignment.
            If IsSameVal_OpenXmlLeafElement(workAnchorHorizontalPosition.HorizontalAlignment, ansAnchorHorizontalPosition.HorizontalAlignment) = False OrElse workAnchorHorizontalPosition.HorizontalAlignment Is Nothing Then
                ' Reached when the alignments differ or the work has none: a work alignment that
                ' differs from the answer's fails, so only an explicit offset can still pass.
                If workAnchorHorizontalPosition.HorizontalAlignment IsNot Nothing Then Return False
                If workAnchorHorizontalPosition.PositionOffset Is Nothing Then Return False
                ' Integer.Parse throws on non-numeric offset text, so such input raises an
                ' exception instead of returning False.
                Dim workOffset = Integer.Parse(workAnchorHorizontalPosition.PositionOffset.Text)
                If HorizontalMarginOffset - 50000 > workOffset OrElse workOffset > HorizontalMarginOffset + 50000 Then Return False
            End If
        Else
            ' A frame that differs from the answer's is accepted only if it is Page, and only with
            ' the wider page window.
            If workAnchorHorizontalPosition.RelativeFrom.Value <> HorizontalRelativePositionValues.Page Then Return False
            If workAnchorHorizontalPosition.PositionOffset Is Nothing Then Return False
            Dim workOffset = Integer.Parse(workAnchorHorizontalPosition.PositionOffset.Text)
            If HorizontalPageOffset - 100000 > workOffset OrElse workOffset > HorizontalPageOffset + 100000 Then Return False
        End If
        Dim workAnchorVerticalPosition = workAnchor.VerticalPosition
        If workAnchorVerticalPosition Is Nothing Then Return False
        Dim ansAnchorVerticalPosition = ansAnchor.VerticalPosition
        ' Mirrors the horizontal logic: the same frame allows a matching alignment or a narrow
        ' offset window, while another frame must be Paragraph.
        If IsSameVal_OpenXmlSimpleType(workAnchorVerticalPosition.RelativeFrom, ansAnchorVerticalPosition.RelativeFrom, Nothing) Then
            If IsSameVal_OpenXmlLeafElement(workAnchorVerticalPosition.VerticalAlignment, ansAnchorVerticalPosition.VerticalAlignment) = False OrElse workAnchorVerticalPosition.VerticalAlignment Is Nothing Then
                If workAnchorVerticalPosition.VerticalAlignment IsNot Nothing Then Return False
                If workAnchorVerticalPosition.PositionOffset Is Nothing Then Return False
                Dim workOffset = Integer.Parse(workAnchorVerticalPosition.PositionOffset.Text)
                ' Example: an offset of 1750000 passes, while 1830000 is above the 1820380 limit
                ' and fails.
                If VerticalOffset - 50000 > workOffset OrElse workOffset > VerticalOffset + 50000 Then Return False
            End If
        Else
            If workAnchorVerticalPosition.RelativeFrom.Value <> VerticalRelativePositionValues.Paragraph Then Return False
            If workAnchorVerticalPosition.PositionOffset Is Nothing Then Return False
            Dim workOffset = Integer.Parse(workAnchorVerticalPosition.PositionOffset.Text)
            ' Example: 2500000 falls outside 1670380..1870380, but it is inside 2384755..2584755,
            ' so it is still accepted.
            If VerticalOffset - 100000 > workOffset OrElse workOffset > VerticalOffset + 100000 Then
                If VerticalOffsetReal - 100000 > workOffset OrElse workOffset > VerticalOffsetReal + 100000 Then Return False
            End If
        End If

        ' Searches every table from GetTables, including any Text descendant at any depth, and
        ' takes the first match.
        Dim workTopLevelFirstLastTable = WorkDocument.GetTables().FirstOrDefault(Function(t) As Boolean
                                                                                     Return (t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)().FirstOrDefault(Function(te) te.Text.Equals(FirstPageLastTableTitle)) IsNot Nothing)
                                                                                 End Function)
        Dim firstPageLastTableIndex = WorkDocument.Body.IndexOf(workTopLevelFirstLastTable)
        ' Ancestors runs from the parent upward, so FirstOrDefault gives the innermost paragraph
        ' holding the drawing.
        Dim shapeParagraph = workGraphicData.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().FirstOrDefault()
        Dim shapeParagraphIndex = WorkDocument.Body.IndexOf(shapeParagraph)
        ' An index equal to or below the table's means the shape paragraph is not after the table
        ' in body order, so the check fails.
        If shapeParagraphIndex <= firstPageLastTableIndex Then Return False

        Return True
    End Function

    Private Function GetGraphicDataWithTextBox(document As WordprocessingDocument) As GraphicData
        Dim graphicDatas = document.GetGraphicDatas()
        Dim textBoxGraphicData As GraphicData = Nothing
        ' Each candidate with a TextBoxInfo2 overwrites the previous one, so the last match in
        ' enumeration order is returned; the result is Nothing when no candidate has a text box.
        For Each candidate In graphicDatas
            If candidate.Descendants(Of TextBoxInfo2).Count = 0 Then Continue For
            Dim candidateTextBoxInfo2 = candidate.Descendants(Of TextBoxInfo2).FirstOrDefault()
            textBoxGraphicData = candidate
        Next

        Return textBoxGraphicData
    End Function

    ''' <summary>
    ''' Compares, in order: the cNvSpPr text box flag, the spPr black-and-white mode, the preset
    ''' geometry, fill, outline and line ends, and finally the text box content; each work-side
    ''' element is required.
    ''' </summary>
    Private Function IsSameGraphicData(workGraphicData As GraphicData, answerGraphicData As GraphicData) As Boolean
        '②挿入された図形で、塗りつぶしは「塗りなし」、枠線は「黒、実線、0.5pt」
        'cNvSpPr
        Dim workNonVisualDrawingShapeProperties = workGraphicData.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.NonVisualDrawingShapeProperties).FirstOrDefault()
        Dim ansNonVisualDrawingShapeProperties = answerGraphicData.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.NonVisualDrawingShapeProperties).FirstOrDefault()
        If workNonVisualDrawingShapeProperties Is Nothing Then Return False
        If IsSameVal_OpenXmlSimpleType(workNonVisualDrawingShapeProperties.TextBox, ansNonVisualDrawingShapeProperties.TextBox, Nothing) = False Then Return False

        'spPr
        Dim workShapeProperties = workGraphicData.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.ShapeProperties).FirstOrDefault()
        Dim ansShapeProperties = answerGraphicData.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.ShapeProperties).FirstOrDefault()
        If workShapeProperties Is Nothing Then Return False
        If IsSameVal_OpenXmlSimpleType(workShapeProperties.BlackWhiteMode, ansShapeProperties.BlackWhiteMode, Nothing) = False Then Return False

        Dim workPresetGeometry = workShapeProperties.Elements(Of PresetGeometry).FirstOrDefault()
        Dim ansPresetGeometry = ansShapeProperties.Elements(Of PresetGeometry).FirstOrDefault()
        If workPresetGeometry Is Nothing Then Return False
        If IsSameVal_OpenXmlSimpleType(workPresetGeometry.Preset, ansPresetGeometry.Preset, Nothing) = False Then Return False
        ' Only the presence of the adjust value list is compared, not the guides inside it.
        If workPresetGeometry.AdjustValueList Is Nothing Xor ansPresetGeometry.AdjustValueList Is Nothing Then Return False

        ' The shape fill: "no fill" (a:noFill in spPr) must be set on both sides or on neither.
        Dim workShapeNoFill = workShapeProperties.Elements(Of DocumentFormat.OpenXml.Drawing.NoFill)().FirstOrDefault()
        Dim ansShapeNoFill = ansShapeProperties.Elements(Of DocumentFormat.OpenXml.Drawing.NoFill)().FirstOrDefault()
        ' Presence must match: if one side has a:noFill directly under spPr and the other lacks
        ' it, the check fails.
        If workShapeNoFill Is Nothing Xor ansShapeNoFill Is Nothing Then Return False

        Dim workOutline = workShapeProperties.Elements(Of DocumentFormat.OpenXml.Drawing.Outline).FirstOrDefault()
        Dim ansOutline = ansShapeProperties.Elements(Of DocumentFormat.OpenXml.Drawing.Outline).FirstOrDefault()
        If workOutline Is Nothing Then Return False
        ' The expected line width comes from the answer; for example, 0.5 pt is 6350 EMU at 12700
        ' EMU per point.
        If IsSameVal_OpenXmlSimpleType(workOutline.Width, ansOutline.Width, Nothing) = False Then Return False

        Dim workNoFill = workOutline.Elements(Of DocumentFormat.OpenXml.Drawing.NoFill)().FirstOrDefault()
        Dim ansNoFill = ansOutline.Elements(Of DocumentFormat.OpenXml.Drawing.NoFill)().FirstOrDefault()
        ' An a:noFill inside a:ln means no line is drawn, so its presence must match the answer.
        If workNoFill Is Nothing Xor ansNoFill Is Nothing Then Return False

        Dim workMiter = workOutline.Elements(Of DocumentFormat.OpenXml.Drawing.Miter)().FirstOrDefault()
        Dim ansMiter = ansOutline.Elements(Of DocumentFormat.OpenXml.Drawing.Miter)().FirstOrDefault()
        ' Miter joins must be present on both sides or on neither, and their limits are compared
        ' only when both exist.
        If workMiter Is Nothing Xor ansMiter Is Nothing Then Return False
        If workMiter IsNot Nothing AndAlso ansMiter IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workMiter.Limit, ansMiter.Limit, Nothing) = False Then Return False
        End If
        ' Head and tail line ends are compared by presence only; their attributes are not checked.
        Dim workHeadEnd = workOutline.Elements(Of DocumentFormat.OpenXml.Drawing.HeadEnd)().FirstOrDefault()
        Dim ansHeadEnd = ansOutline.Elements(Of DocumentFormat.OpenXml.Drawing.HeadEnd)().FirstOrDefault()
        If workHeadEnd Is Nothing Xor ansHeadEnd Is Nothing Then Return False

        Dim workTailEnd = workOutline.Elements(Of DocumentFormat.OpenXml.Drawing.TailEnd)().FirstOrDefault()
        Dim ansTailEnd = ansOutline.Elements(Of DocumentFormat.OpenXml.Drawing.TailEnd)().FirstOrDefault()
        If workTailEnd Is Nothing Xor ansTailEnd Is Nothing Then Return False

        Dim workTextBoxInfo2 = workGraphicData.Descendants(Of TextBoxInfo2)().FirstOrDefault()
        If workTextBoxInfo2 Is Nothing Then Return False
        Dim ansTextBoxInfo2 = answerGraphicData.Descendants(Of TextBoxInfo2)().FirstOrDefault()
        If IsSameAustinTextBox(workTextBoxInfo2, ansTextBoxInfo2) = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Compares the paragraph borders, the italic mark, the paragraph-mark color and the full inner
    ''' text of the two text boxes.
    ''' </summary>
    Private Function IsSameAustinTextBox(workTextBoxInfo2 As TextBoxInfo2, answerTextBoxInfo2 As TextBoxInfo2) As Boolean
        ' Only the first ParagraphBorders in each text box is used. The work fails without one;
        ' the answer's is assumed present.
        Dim workParagraphBorders = workTextBoxInfo2.Descendants(Of ParagraphBorders)().FirstOrDefault()
        If workParagraphBorders Is Nothing Then Return False
        Dim ansParagraphBorders = answerTextBoxInfo2.Descendants(Of ParagraphBorders)().FirstOrDefault()

        ' Top and bottom borders must each be present on both sides or on neither; when present,
        ' style, size, spacing, color and theme color must all be equal.
        If (workParagraphBorders.TopBorder Is Nothing) Xor (ansParagraphBorders.TopBorder Is Nothing) Then Return False
        If workParagraphBorders.TopBorder IsNot Nothing AndAlso ansParagraphBorders.TopBorder IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.TopBorder.Val, ansParagraphBorders.TopBorder.Val, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.TopBorder.Size, ansParagraphBorders.TopBorder.Size, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.TopBorder.Space, ansParagraphBorders.TopBorder.Space, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.TopBorder.Color, ansParagraphBorders.TopBorder.Color, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.TopBorder.ThemeColor, ansParagraphBorders.TopBorder.ThemeColor, Nothing) = False Then Return False
        End If
        If (workParagraphBorders.BottomBorder Is Nothing) Xor (ansParagraphBorders.BottomBorder Is Nothing) Then Return False
        If workParagraphBorders.BottomBorder IsNot Nothing AndAlso ansParagraphBorders.BottomBorder IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.BottomBorder.Val, ansParagraphBorders.BottomBorder.Val, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.BottomBorder.Size, ansParagraphBorders.BottomBorder.Size, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.BottomBorder.Space, ansParagraphBorders.BottomBorder.Space, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.BottomBorder.Color, ansParagraphBorders.BottomBorder.Color, Nothing) = False Then Return False
            If IsSameVal_OpenXmlSimpleType(workParagraphBorders.BottomBorder.ThemeColor, ansParagraphBorders.BottomBorder.ThemeColor, Nothing) = False Then Return False
        End If

        ' On the work side, ?. turns a missing paragraph-mark run properties element into Nothing,
        ' so the Xor check fails it. The answer side has no ?. and expects that element.
        Dim workItalic = workTextBoxInfo2.Descendants(Of ParagraphMarkRunProperties).FirstOrDefault()?.Elements(Of Italic)().FirstOrDefault()
        Dim ansItalic = answerTextBoxInfo2.Descendants(Of ParagraphMarkRunProperties).FirstOrDefault().Elements(Of Italic)().FirstOrDefault()
        If (workItalic Is Nothing) Xor (ansItalic Is Nothing) Then Return False

        ' Only the first Color under the first paragraph-mark run properties is compared.
        Dim workParagraphMarkRunPropertiesFirstColor = workTextBoxInfo2.Descendants(Of ParagraphMarkRunProperties).FirstOrDefault()?.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Color)().FirstOrDefault()
        Dim ansParagraphMarkRunPropertiesFirstColor = answerTextBoxInfo2.Descendants(Of ParagraphMarkRunProperties).FirstOrDefault().Elements(Of DocumentFormat.OpenXml.Wordprocessing.Color)().FirstOrDefault()
        If (workParagraphMarkRunPropertiesFirstColor Is Nothing) Xor (ansParagraphMarkRunPropertiesFirstColor Is Nothing) Then Return False
        If workParagraphMarkRunPropertiesFirstColor IsNot Nothing AndAlso ansParagraphMarkRunPropertiesFirstColor IsNot Nothing Then
            If IsSameColor(workParagraphMarkRunPropertiesFirstColor, ansParagraphMarkRunPropertiesFirstColor) = False Then Return False
        End If

        '最後に図形に指定された既定のテキストに誤りのないことを確認する
        If workTextBoxInfo2.InnerText.Equals(answerTextBoxInfo2.InnerText) = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Each attribute must be present on both sides or on neither, and equal when present. For
    ''' example, a work color with only Val against an answer with Val and ThemeColor fails at the
    ''' ThemeColor check.
    ''' </summary>
    Private Function IsSameColor(workColor As DocumentFormat.OpenXml.Wordprocessing.Color, answerColor As DocumentFormat.OpenXml.Wordprocessing.Color) As Boolean
        If (workColor.ThemeColor Is Nothing) Xor (answerColor.ThemeColor Is Nothing) Then Return False
        If workColor.ThemeColor IsNot Nothing AndAlso answerColor.ThemeColor IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor, Nothing) = False Then Return False
        End If

        If (workColor.Val Is Nothing) Xor (answerColor.Val Is Nothing) Then Return False
        If workColor.Val IsNot Nothing AndAlso answerColor.Val IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val, Nothing) = False Then Return False
        End If

        Return True
    End Function

End Class
