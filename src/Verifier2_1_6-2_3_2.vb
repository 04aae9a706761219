' Checks a learner's work document against a model answer document, one task per class: a footnote
' after given text, a text drawing's wrapping, size and position, an image's preset shape, a
' group's wrapping, a paragraph's style, the page background, page margins and table header rows.
' Each class overrides VerifyInner, and some also override VerifyInnerMistake, using the
' WorkDocument and AnswerDocument it inherits. Each check returns False at the first mismatch and
' True only when every test passes. Lookups in the work document are null-checked first, and the
' answer document is expected to contain the same elements, since its results are used directly.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports D = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports V = DocumentFormat.OpenXml.Vml


Public Class Verifier2_1_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The paragraph is found in both documents by this text. TargetBeforeFootNoteText is the
    ''' ending of the run that must be directly followed by the footnote reference.
    ''' </summary>
    Private Const TargetParagraphText As String = "園児と家族の計3名まで"
    Private Const TargetBeforeFootNoteText As String = "3名まで"

    Private Const TargetFootNoteText As String = "両親または兄弟姉妹"

    Protected Overrides Function VerifyInner() As Boolean
        ' A work document without the paragraph fails at once. The answer paragraph is then passed
        ' on for a run-by-run comparison.
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        End If
        Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetParagraphText, True, False, True)
        If Not IsSameFootnote(workParagraph, answerParagraph, TargetBeforeFootNoteText) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 指定段落の指定脚注が一致しているか否かを返します.
    ''' </summary>
    ''' <param name="workParagraph">作業ファイルの指定段落</param>
    ''' <param name="answerparagraph">模範ファイルの指定段落</param>
    Private Function IsSameFootnote(workParagraph As Paragraph, answerparagraph As Paragraph, beforeFootNoteText As String) As Boolean
        ' Takes the first run whose first Text element ends with the suffix. Runs with no Text are
        ' excluded by the IsNot Nothing test before EndsWith runs. For example, a run reading
        ' "計3名まで" matches, but one reading "3名までです" does not.
        Dim targetWorkRun = (
            From r In workParagraph.Elements(Of Run)()
            Where
                r.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso
                r.Elements(Of Text)().FirstOrDefault().Text.EndsWith(beforeFootNoteText)
        ).FirstOrDefault()

        Dim targetAnswerRun = (
            From r In answerparagraph.Elements(Of Run)()
            Where
                r.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso
                r.Elements(Of Text)().FirstOrDefault().Text.EndsWith(beforeFootNoteText)
        ).FirstOrDefault()

        If targetWorkRun Is Nothing Then
            Return False
        End If

        ' Indexes count Run children only, so other paragraph children such as bookmarks do not
        ' shift the position used below.
        Dim workRunIndex = workParagraph.Elements(Of Run)().IndexOf(targetWorkRun)
        Dim answerRunIndex = answerparagraph.Elements(Of Run)().IndexOf(targetAnswerRun)


        ' The reference must sit in the run right after the matched one. If the match is at index
        ' 2, run 3 is read, and a matched last run yields Nothing and fails.
        Dim nextWorkRun = workParagraph.Elements(Of Run)().ElementAtOrDefault(workRunIndex + 1)

        If nextWorkRun Is Nothing Then
            Return False
        End If

        ' Only the first FootnoteReference in that run is used, and its Id links the run to an
        ' entry in the footnotes part.
        Dim nextWorkRef = nextWorkRun.Elements(Of FootnoteReference)().FirstOrDefault()
        If nextWorkRef Is Nothing Then
            Return False
        End If

        Dim nextAnswerRun = answerparagraph.Elements(Of Run)().ElementAtOrDefault(answerRunIndex + 1)

        Dim nextAnswerRef = nextAnswerRun.Elements(Of FootnoteReference)().FirstOrDefault()

        Dim workFootnote = GetFootnote(WorkDocument, CInt(nextWorkRef.Id.Value))

        Dim answerFootnote = GetFootnote(AnswerDocument, CInt(nextAnswerRef.Id.Value))

        If workFootnote Is Nothing Then
            Return False
        End If
        ' This compares how many RunStyle elements each footnote holds, not which styles they
        ' name. The inner text is then trimmed, so spaces at either end are ignored, but the rest
        ' must match exactly.
        If answerFootnote.Descendants(Of RunStyle).Count() <> workFootnote.Descendants(Of RunStyle).Count() Then
            Return False
        End If
        If workFootnote.InnerText.Trim() <> answerFootnote.InnerText.Trim() Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when the document has no footnotes part or no footnotes root. Otherwise it
    ''' returns the first Footnote whose Id equals the given number.
    ''' </summary>
    Protected Function GetFootnote(document As WordprocessingDocument, id As Integer) As Footnote

        Dim part = document.Document.MainDocumentPart.FootnotesPart

        If part Is Nothing Then
            Return Nothing
        End If

        Dim footnotesElement As Footnotes = part.Footnotes
        If footnotesElement Is Nothing Then
            Return Nothing
        End If

        Return (
            From e In footnotesElement.Elements(Of Footnote)()
            Where e.Id.Value = id
        ).FirstOrDefault()
    End Function
End Class

Public Class Verifier2_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const targetText As String = "入場無料！"

    Private Const VerticalOffset As Integer = 12065

    Private Const HorizontalOffset As Integer = 4277995


    ''' <summary>
    ''' Finds the drawing that contains the target text in both documents and compares its anchored
    ''' layout, which is wrapping, extent, horizontal and vertical placement and the VML shape Id.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workDrawingByText As Drawing = WorkDocument.GetDrawingByText(targetText)
        If workDrawingByText Is Nothing Then
            Return False
        End If
        Dim answerDrawingByText As Drawing = AnswerDocument.GetDrawingByText(targetText)

        Dim workAnchor = workDrawingByText.Anchor
        Dim answerAnchor = answerDrawingByText.Anchor
        If workAnchor Is Nothing Then
            Return False
        End If

        ' Three wrap states pass. Square wrapping passes if its WrapText equals the answer's.
        ' Without square wrapping, a drawing set behind the text fails, and otherwise a WrapNone
        ' element must be present.
        Dim workWrap_Square As DW.WrapSquare = workAnchor.Elements(Of DW.WrapSquare).FirstOrDefault()

        If workWrap_Square IsNot Nothing Then
            Dim answerWrap_Square As DW.WrapSquare = answerAnchor.Elements(Of DW.WrapSquare).FirstOrDefault()
            If Not IsSameVal_OpenXmlSimpleType(workWrap_Square.WrapText, answerWrap_Square.WrapText, Nothing) Then
                Return False
            End If
            'WrapSquareが無い場合は背面に設定されていないことを確認する(まず負荷の少ないほうから)
        ElseIf workAnchor.BehindDoc.Value Then
            Return False
            '背面に設定されていないことを確認する際にWrapNoneの場合だけOKとする
        Else
            If (workAnchor.Elements(Of DW.WrapNone).FirstOrDefault Is Nothing) Then
                Return False
            End If
        End If

        ' Width and height in EMUs must equal the answer's exactly, with no tolerance.
        If workAnchor.Extent.Cx.Value <> answerAnchor.Extent.Cx.Value Then
            Return False
        End If
        If workAnchor.Extent.Cy.Value <> answerAnchor.Extent.Cy.Value Then
            Return False
        End If

        '水平方向の配置
        Dim workHorizontal As DW.HorizontalPosition = workAnchor.Descendants(Of DW.HorizontalPosition).FirstOrDefault()
        If workHorizontal Is Nothing Then
            Return False
        End If

        Dim answerHorizontal As DW.HorizontalPosition = answerAnchor.Descendants(Of DW.HorizontalPosition).FirstOrDefault()
        ' If the work drawing is positioned relative to the same base as the answer, its alignment
        ' element must match. Otherwise the drawing must be positioned relative to the column with
        ' an explicit offset.
        If IsSameVal_OpenXmlSimpleType(workHorizontal.RelativeFrom, answerHorizontal.RelativeFrom, Nothing) Then
            If Not IsSameVal_OpenXmlLeafElement(workHorizontal.HorizontalAlignment, answerHorizontal.HorizontalAlignment) Then
                Return False
            End If
        Else
            If workHorizontal.RelativeFrom.Value <> DW.HorizontalRelativePositionValues.Column Then
                ',または絶対的な距離に設定されていることを確認する
                Return False
            End If
            If workHorizontal.PositionOffset Is Nothing Then
                Return False
            End If
            ' The offset text is parsed as an integer and must lie within 30000 of
            ' HorizontalOffset, which is 4247995 to 4307995 inclusive. The comparisons are strict,
            ' so the end points pass.
            Dim left As Integer = Integer.Parse(workHorizontal.PositionOffset.Text)
            If left < HorizontalOffset - 30000 OrElse HorizontalOffset + 30000 < left Then
                Return False
            End If
        End If

        '垂直方向の配置
        Dim workVertical As DW.VerticalPosition = workAnchor.Descendants(Of DW.VerticalPosition).FirstOrDefault()
        If workVertical Is Nothing Then
            Return False
        End If
        Dim answerVertical As DW.VerticalPosition = answerAnchor.Descendants(Of DW.VerticalPosition).FirstOrDefault()
        ' Same scheme as the horizontal check, but the fallback requires placement relative to the
        ' paragraph.
        If (IsSameVal_OpenXmlSimpleType(workVertical.RelativeFrom, answerVertical.RelativeFrom, Nothing)) Then
            If Not IsSameVal_OpenXmlLeafElement(workVertical.VerticalAlignment, answerVertical.VerticalAlignment) Then
                Return False
            End If
        Else
            If workVertical.RelativeFrom.Value <> DW.VerticalRelativePositionValues.Paragraph Then
                ',または絶対的な距離に設定されていることを確認する
                Return False
            End If
            If workVertical.PositionOffset Is Nothing Then
                Return False
            End If
            ' The window is 20000 either side of VerticalOffset, which is -7935 to 32065, so a
            ' small negative offset still passes.
            Dim top As Integer = Integer.Parse(workVertical.PositionOffset.Text)
            If top < VerticalOffset - 20000 OrElse VerticalOffset + 20000 < top Then
                Return False
            End If
        End If

        ' Goes up two levels from the drawing and takes the first VML shape below that ancestor.
        ' Its Id must equal the one found the same way in the answer document.
        Dim workShape = (workDrawingByText.Parent.Parent.Descendants(Of V.Shape)) _
                .FirstOrDefault()
        If workShape Is Nothing Then
            Return False
        End If

        Dim answerShape = (answerDrawingByText.Parent.Parent.Descendants(Of V.Shape)) _
                .FirstOrDefault()
        If Not IsSameVal_OpenXmlSimpleType(workShape.Id, answerShape.Id, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class

Public Class Verifier2_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetImageName As String = "フラワー3.jpg"
    Private Const mistakeImageName As String = "押し花3.jpg"


    ''' <summary>
    ''' Finds the named image in both documents and compares the preset geometry of the first
    ''' PresetGeometry in each drawing, which is the shape the picture is cropped or framed to.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workDrawing = WorkDocument.GetDrawing(TargetImageName)
        If workDrawing Is Nothing Then
            Return False
        End If
        Dim answerDrawing = AnswerDocument.GetDrawing(TargetImageName)

        Dim workPresetGeometry = workDrawing.Descendants(Of D.PresetGeometry).FirstOrDefault()
        Dim answerPresetGeometry = answerDrawing.Descendants(Of D.PresetGeometry).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(workPresetGeometry.Preset, answerPresetGeometry.Preset, Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs the same preset comparison as VerifyInner, but for the image under mistakeImageName. A
    ''' missing image there returns False.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workDrawing = WorkDocument.GetDrawing(mistakeImageName)
        If workDrawing Is Nothing Then
            Return False
        End If
        Dim answerDrawing = AnswerDocument.GetDrawing(mistakeImageName)

        Dim workPresetGeometry = workDrawing.Descendants(Of D.PresetGeometry).FirstOrDefault()
        Dim answerPresetGeometry = answerDrawing.Descendants(Of D.PresetGeometry).FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(workPresetGeometry.Preset, answerPresetGeometry.Preset, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class

Public Class Verifier2_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetGroupName As String = "グループ化 42"

    ''' <summary>
    ''' The group drawing must be anchored and use square wrapping whose WrapText equals the
    ''' answer's. An inline drawing or any other wrap type fails.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workDrawing = GetDrawingbyGroupId(WorkDocument, TargetGroupName)
        If workDrawing Is Nothing Then
            Return False
        End If
        Dim answerDrawing = GetDrawingbyGroupId(AnswerDocument, TargetGroupName)

        Dim workAnchor = workDrawing.Anchor
        Dim answerAnchor = answerDrawing.Anchor
        If workAnchor Is Nothing Then
            Return False
        End If

        Dim workWrap_Square As DW.WrapSquare = workAnchor.Elements(Of DW.WrapSquare).FirstOrDefault()

        If workWrap_Square Is Nothing Then
            Return False
        End If

        Dim answerWrap_Square As DW.WrapSquare = answerAnchor.Elements(Of DW.WrapSquare).FirstOrDefault()
        If Not IsSameVal_OpenXmlSimpleType(workWrap_Square.WrapText, answerWrap_Square.WrapText, Nothing) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks every Drawing under the body in document order and reads only the first DocProperties
    ''' of each. A Drawing without one is skipped. The first drawing whose Name equals groupName
    ''' exactly, case included, is returned, or Nothing if none matches.
    ''' </summary>
    Public Function GetDrawingbyGroupId(document As WordprocessingDocument, groupName As String) As Drawing
        'ファイルの中から対象のEleemntを探す
        Dim alldrawings = document.Body.Descendants(Of Drawing)()

        Dim foundDrawing As Drawing = Nothing
        For Each currentDrawing As Drawing In alldrawings
            Dim docProperties As DW.DocProperties = currentDrawing.Descendants(Of DW.DocProperties)().FirstOrDefault
            If docProperties Is Nothing Then
                Continue For
            End If
            If groupName.Equals(CStr(docProperties.Name)) Then
                foundDrawing = currentDrawing
                Exit For
            End If
        Next
        Return foundDrawing
    End Function
End Class

Public Class Verifier2_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetParagraphText As String = "山北駅前の大通りを右に進み、"
    Private Const mistakeParagraphText As String = "＜会場へのアクセス＞"

    ''' <summary>
    ''' The style is resolved through GetStyleByParagraph. The work and answer styles are compared
    ''' by their display name, StyleName.Val, not by style Id.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        End If
        Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetParagraphText, True, False, True)
        Dim workHeadingStyle As Style = GetStyleByParagraph(WorkDocument, workParagraph)
        If workHeadingStyle Is Nothing Then
            Return False
        End If
        Dim answerHeadingStyle As Style = GetStyleByParagraph(AnswerDocument, answerParagraph)

        If Not IsSameVal_OpenXmlSimpleType(workHeadingStyle.StyleName.Val, answerHeadingStyle.StyleName.Val, Nothing) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Passes only if the paragraph with mistakeParagraphText and the paragraph directly after it
    ''' both resolve to no style. If the found paragraph is the last one, there is no next paragraph
    ''' and the check fails.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(mistakeParagraphText, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        End If
        Dim workHeadingStyle As Style = GetStyleByParagraph(WorkDocument, workParagraph)
        If workHeadingStyle IsNot Nothing Then
            Return False
        End If

        Dim workParagraphIndex = WorkDocument.GetParagraphs().IndexOf(workParagraph)
        Dim nextParagraph = WorkDocument.GetParagraphs().ElementAtOrDefault(workParagraphIndex + 1)
        If nextParagraph Is Nothing Then
            Return False
        End If
        Dim nextWorkHeadingStyle As Style = GetStyleByParagraph(WorkDocument, nextParagraph)
        If nextWorkHeadingStyle IsNot Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the rStyle inside the paragraph mark's run properties (pPr/rPr/rStyle), not the
    ''' paragraph's pStyle. Each missing level returns Nothing. The value is then matched against
    ''' StyleId across all Style elements, so an rStyle of "X" returns the style whose styleId is
    ''' "X".
    ''' </summary>
    Public Function GetStyleByParagraph(document As WordprocessingDocument, paragraph As Paragraph) As Style
        Dim styles = document.StyleDefinitionsPart.Styles()

        If styles Is Nothing Then
            Return Nothing
        End If

        Dim paragraphProperties = paragraph.ParagraphProperties
        If paragraphProperties Is Nothing Then
            Return Nothing
        End If
        Dim paragraphMarkRunProperties = paragraphProperties.ParagraphMarkRunProperties
        If paragraphMarkRunProperties Is Nothing Then
            Return Nothing
        End If
        Dim runStyle = paragraphMarkRunProperties.Elements(Of RunStyle)().FirstOrDefault()
        If runStyle Is Nothing Then
            Return Nothing
        End If

        Dim foundStyle = (
        From e In styles.Descendants(Of Style)()
        Where
          e.StyleId.Value = runStyle.Val.Value
     ).FirstOrDefault()

        Return foundStyle
    End Function
End Class

Public Class Verifier2_2_5
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const ColorCodeGold As String = "FFC000"

    ''' <summary>
    ''' Only the work document is read. Its background needs the exact color string FFC000, a theme
    ''' color of Accent4 and no theme tint. The ElseIf chain returns at the first test that fails.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim background = WorkDocument.Document.MainDocumentPart.Document.Elements(Of DocumentBackground)().FirstOrDefault()

        If background Is Nothing Then
            Return False
        ElseIf background.Color Is Nothing OrElse Not ColorCodeGold.Equals(background.Color.Value) Then
            Return False
        ElseIf background.ThemeColor Is Nothing OrElse background.ThemeColor.Value <> W.ThemeColorValues.Accent4 Then
            Return False
        ElseIf background.ThemeTint IsNot Nothing Then
            Return False
        Else
            Return True
        End If

    End Function
End Class

Public Class Verifier2_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' Both documents' page margins are handed to the inherited ComparePageMargin, with zero
        ' for each of its four trailing arguments.
        Dim workPageMargin = WorkDocument.PageMargin
        Dim answerPageMargin = AnswerDocument.PageMargin

        Return ComparePageMargin(workPageMargin, answerPageMargin, 0, 0, 0, 0)
    End Function

End Class

Public Class Verifier2_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' Table counts must match. After that, only the first table of the work document is
        ' examined, and the answer's tables are not read further.
        If WorkDocument.GetTables().Count <> AnswerDocument.GetTables().Count Then
            Return False
        End If
        Dim workTable = WorkDocument.GetTables().ElementAtOrDefault(0)

        Dim workTableRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()

        For Each workTableRow As TableRow In workTableRows
            ' The row index comes from the row's position in the enumeration. Index 0 is the first
            ' row, and that row must be the one marked to repeat as a header.
            Dim rowNumber As Integer = workTableRows.IndexOf(workTableRow)
            Dim workTableRowProp As TableRowProperties = workTableRow.TableRowProperties

            ' A later row without row properties cannot carry a header mark, so it is skipped. The
            ' first row without them falls through to the next test and fails.
            If workTableRowProp Is Nothing AndAlso rowNumber <> 0 Then
                'table行プロパティがなく、最初の行以外の場合はチェック対象外
                Continue For
            End If
            If workTableRowProp Is Nothing Then
                Return False
            End If

            Dim workHeader As TableHeader = workTableRow.TableRowProperties.Elements(Of TableHeader).FirstOrDefault()

            ' The first row must have TableHeader, and any later row that has it fails. For a
            ' three-row table, only row 0 marked passes, while rows 0 and 1 both marked fails. A
            ' table with no rows returns True.
            If workHeader Is Nothing Then
                If rowNumber = 0 Then
                    Return False
                End If
            Else
                If rowNumber <> 0 Then
                    Return False
                End If
            End If
        Next workTableRow
        Return True
    End Function

End Class
