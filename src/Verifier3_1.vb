' Grades a Word exercise by comparing the trainee's work document with an answer document, using
' one verifier class per task. Each class overrides VerifyInner from
' AbstractWordprocessingDocumentVerifier and returns False at the first mismatch. The classes
' share no state beyond the inherited WorkDocument and AnswerDocument and the helpers
' GetParagraph, GetParagraphs, GetTables, GetSectionProperties and IsSameVal_OpenXmlSimpleType.
' Most classes find a paragraph by a fixed text, then step to nearby paragraphs, runs, section
' properties or table grids and compare selected formatting. Presence is checked step by step in
' the work document, while the answer document is expected to hold every element being compared.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Passes when the work document's single persisted diagram layout holds the same shapes as the
''' answer's, in the same order and with the same paragraph texts.
''' </summary>
Public Class Verifier3_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' Exactly one persisted diagram layout part is required, so FirstOrDefault below picks the
        ' only one; no diagram or several diagrams fail at once.
        If WorkDocument _
           .Document _
           .MainDocumentPart _
           .DiagramPersistLayoutParts _
           .Count <> 1 Then _
               Return False

        Dim wkLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim ansLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        If wkLayoutPart Is Nothing Then Return False

        ' Only a ShapeTree that is a direct child of the layout root is searched; without one, the
        ' work diagram has no shapes to compare.
        Dim wkShapeTree = wkLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault()
        If wkShapeTree Is Nothing Then Return False
        Dim ansShapeTree = ansLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault()

        Dim wkShapes = wkShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()
        Dim ansShapes = ansShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()

        ' Shapes are paired purely by position, so the counts must agree before the index loop;
        ' for example, 5 work shapes against 5 answer shapes are compared as pairs 0 to 4.
        Dim wkShapeCount = wkShapes.Count()
        Dim ansShapeCount = ansShapes.Count()
        If wkShapeCount <> ansShapeCount Then _
            Return False

        For shapeIdx = 0 To ansShapeCount - 1
            ' Descendants gathers every DrawingML paragraph in the shape's text body, so a shape
            ' showing two lines of text yields two paragraphs to pair.
            Dim wkShapeParagraphs = wkShapes(shapeIdx).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim ansShapeParagraphs = ansShapes(shapeIdx).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()

            Dim wkParagraphCount = wkShapeParagraphs.Count()
            Dim ansParagraphCount = ansShapeParagraphs.Count()
            If wkParagraphCount <> ansParagraphCount Then _
                Return False

            For paragraphIdx = 0 To wkParagraphCount - 1
                Dim wkText = wkShapeParagraphs(paragraphIdx).InnerText
                Dim ansText = ansShapeParagraphs(paragraphIdx).InnerText

                ' String.Equals here is ordinal and case-sensitive, so any extra space or changed
                ' character fails the task.
                If Not wkText.Equals(ansText) Then Return False
            Next

        Next

        Return True

    End Function

End Class

''' <summary>
''' Checks, without reading the answer document, that each listed text is bold, double-underlined in
''' red and not italic.
''' </summary>
Public Class Verifier3_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    ' 確認したターゲット段落
    Private ReadOnly TargetTexts As New List(Of String)({"プライベートエリア", "ハンティングエリア"})

    Protected Overrides Function VerifyInner() As Boolean

        ' Stops at the first text that fails, so both listed texts must pass.
        For Each targetText In TargetTexts

            If Not VerifyParagraph(targetText) Then _
                Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Bold only has to be present as an element and its value is not read, whereas Italic must be
    ''' absent altogether.
    ''' </summary>
    Private Function VerifyParagraph(ByVal targetText As String) As Boolean

        'フォントスタイルを取得
        Dim wkRunProperties As RunProperties =
            GetRunProperties(targetText)
        If wkRunProperties Is Nothing Then _
            Return False

        'スタイルの内容を確認
        If wkRunProperties.Bold Is Nothing Then _
            Return False

        'スタイルの内容を確認
        If wkRunProperties.Underline Is Nothing Then _
             Return False
        Dim wkUnderline As Underline = wkRunProperties.Underline

        ' The underline colour must be the hex string FF0000 exactly; an underline with only a
        ' theme colour has no match here.
        If wkUnderline.Color Is Nothing OrElse
            wkUnderline.Color.Value <> "FF0000" Then _
              Return False

        ' The underline style must be Double; a single or wavy underline fails even when it is
        ' red.
        If wkUnderline.Val Is Nothing OrElse
             wkUnderline.Val.Value <> UnderlineValues.Double Then _
               Return False

        If wkRunProperties.Italic IsNot Nothing Then _
            Return False

        Return True

    End Function

    ''' <summary>
    ''' Returns the formatting to test for the target text. It uses RunProperties that are direct
    ''' children of the paragraph if any exist, otherwise those of the first run whose first Text
    ''' equals the target in full, and Nothing when neither is found.
    ''' </summary>
    Private Function GetRunProperties(ByVal targetText As String) As RunProperties

        Dim wkParagraph As Paragraph =
            WorkDocument.GetParagraph(targetText, True, True, True)
        If wkParagraph Is Nothing Then _
            Return Nothing

        Dim wkRunProperties As RunProperties =
            wkParagraph.
                Elements(Of RunProperties)().
                FirstOrDefault()

        If wkRunProperties Is Nothing Then

            ' Only the run's first Text element is compared, so the whole target must sit in one
            ' run; text split over several runs yields Nothing.
            Dim wkRun = wkParagraph.
                            Elements(Of Run)().
                            FirstOrDefault(Function(t) t.Descendants(Of Text)().FirstOrDefault()?.Text = targetText)

            If wkRun Is Nothing Then _
               Return Nothing

            If wkRun.RunProperties Is Nothing Then _
               Return Nothing

            wkRunProperties = wkRun.RunProperties

        End If

        Return wkRunProperties

    End Function

End Class

''' <summary>
''' Checks that the text between the paragraphs found by MeanTextStart and MeanTextEnd was placed in
''' its own two-column section, with the answer's grid, column spacing and separator line.
''' </summary>
Public Class Verifier3_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "目"
    Private Const MeanTextEnd As String = "膨らみます。"

    Protected Overrides Function VerifyInner() As Boolean

        Const RequiredColumnCount As Int16 = 2

        'Shift ＋ Enter 段落区切り前後の段落を取得する
        '1. 段落区切り後の段落を取得
        Dim wkStartParagraph As Paragraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        If (wkStartParagraph Is Nothing) Then Return False

        '2. 段落区切り前の段落を取得
        Dim wkEndParagraph As Paragraph = WorkDocument.GetParagraph(MeanTextEnd, True, False, True)
        If (wkEndParagraph Is Nothing) Then Return False

        '3. 段落区切り前後の段落の前後の段落を求める
        Dim wkParagraphs = WorkDocument.GetParagraphs()
        Dim wkStartParagraphIdx = wkParagraphs.IndexOf(wkStartParagraph)
        Dim wkEndParagraphIdx = wkParagraphs.IndexOf(wkEndParagraph)
        Dim wkStartParagraphPreviousParagraph As Paragraph = wkParagraphs(wkStartParagraphIdx - 1)
        Dim wkEndParagraphNextParagraph As Paragraph = wkParagraphs(wkEndParagraphIdx + 1)

        'ドキュメントが2段組みであることを確認する

        '  1. 段落区切り前の段落が2段組みか確認する
        Dim wkPreviousParagraphProperties As ParagraphProperties =
            wkStartParagraphPreviousParagraph.ParagraphProperties

        ' In WordprocessingML a section's sectPr sits on its last paragraph, so a sectPr on the
        ' paragraph before the start text is what opens a new section at the start text.
        If wkPreviousParagraphProperties Is Nothing Then _
            Return False

        Dim wkSectionProperties As SectionProperties =
            wkPreviousParagraphProperties.SectionProperties

        If wkSectionProperties Is Nothing Then _
            Return False

        Dim wkColumns As Columns = New Columns
        '  段落区切り後の段落が2段組みか確認する。
        If wkEndParagraphNextParagraph IsNot Nothing Then

            Dim wkNextParagraphProperties As ParagraphProperties = wkEndParagraphNextParagraph.ParagraphProperties
            If wkNextParagraphProperties Is Nothing Then _
                Return False

            Dim wkNextSectionProperties = wkNextParagraphProperties.SectionProperties
            If wkNextSectionProperties Is Nothing Then _
                Return False

            wkColumns = wkNextSectionProperties.
                            Elements(Of Columns)().
                            FirstOrDefault()

            If wkColumns Is Nothing Then _
                Return False

            ' ColumnCount must be present and equal to 2; if the attribute is missing, the check
            ' fails.
            If wkColumns.ColumnCount Is Nothing OrElse Not RequiredColumnCount = wkColumns.ColumnCount.Value Then _
                Return False

        Else

            Dim wkLastSectionProperties = WorkDocument.GetSectionProperties()
            If wkLastSectionProperties Is Nothing Then _
                Return False

            wkColumns = wkLastSectionProperties.
                            Elements(Of Columns)().
                            FirstOrDefault()

            If wkColumns Is Nothing Then _
                Return False

            If wkColumns.ColumnCount Is Nothing OrElse Not RequiredColumnCount = wkColumns.ColumnCount.Value Then _
                Return False


        End If


        '段落区切り前後の段落を取り出す
        Dim wkAnsOriginParagraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)
        Dim wkAnsDestinationParagraph = AnswerDocument.GetParagraph(MeanTextEnd, True, False, True)

        '段落区切り前後の段落の前後の段落を取得する
        Dim wkAnsParagraphs = AnswerDocument.GetParagraphs()
        Dim wkAnsOriginParagraphIdx = wkAnsParagraphs.IndexOf(wkAnsOriginParagraph)
        Dim wkAnsDestinationParagraphIdx = wkAnsParagraphs.IndexOf(wkAnsDestinationParagraph)
        Dim wkAnsOriginParagraphPrevParagraph As Paragraph = wkAnsParagraphs(wkAnsOriginParagraphIdx - 1)
        Dim wkAnsOriginParagraphProperties As ParagraphProperties = wkAnsOriginParagraphPrevParagraph.ParagraphProperties
        Dim wkAnsOriginSectionProperties As SectionProperties = wkAnsOriginParagraphProperties.SectionProperties
        Dim wkAnsDestinationParagraphNextParagraph As Paragraph = wkAnsParagraphs(wkAnsDestinationParagraphIdx + 1)

        Dim wkAnswerColumns As Columns
        Dim wkAnsDestinationParagraphProperties As New ParagraphProperties
        Dim wkAnsDestinationSectionProperties As New SectionProperties
        If wkAnsDestinationParagraphNextParagraph IsNot Nothing Then
            wkAnsDestinationParagraphProperties = wkAnsDestinationParagraphNextParagraph.ParagraphProperties
            wkAnsDestinationSectionProperties = wkAnsDestinationParagraphProperties.SectionProperties
        Else
            wkAnsDestinationSectionProperties = AnswerDocument.GetSectionProperties()
        End If
        wkAnswerColumns = wkAnsDestinationSectionProperties.Elements(Of Columns)().FirstOrDefault()
        ' In both documents, the document grid is read from the section that ends before the start
        ' text, not from the two-column section.
        Dim wkDocGrid = wkSectionProperties.Elements(Of DocGrid)().FirstOrDefault()
        Dim wkAnsDocGrid = wkAnsOriginSectionProperties.Elements(Of DocGrid)().FirstOrDefault()

        ' Line pitch, grid type and column spacing must equal the answer's. The separator must be
        ' set in the work document and then match the answer's on/off value.
        If Not IsSameVal_OpenXmlSimpleType(Of Int32Value)(wkDocGrid.LinePitch, wkAnsDocGrid.LinePitch) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of DocGridValues))(wkDocGrid.Type, wkAnsDocGrid.Type) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(wkColumns.Space, wkAnswerColumns.Space) Then Return False
        If wkColumns.Separator Is Nothing Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of OnOffValue)(wkColumns.Separator, wkAnswerColumns.Separator) Then Return False

        Return True

    End Function

End Class

''' <summary>
''' Checks that the paragraph found by MeanTextStart, and the paragraphs right before and after it,
''' have the answer's line spacing.
''' </summary>
Public Class Verifier3_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "猫が人間に飼われるようになったのは、石器時代後期からといわれています。"

    Protected Overrides Function VerifyInner() As Boolean

        Dim wkParagraph As Paragraph = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        If wkParagraph Is Nothing Then Return False
        Dim wkAnsParagraph As Paragraph = AnswerDocument.GetParagraph(MeanTextStart, True, False, True)

        Dim wkParagraphs = WorkDocument.GetParagraphs()
        Dim wkAnsParagraphs = AnswerDocument.GetParagraphs()

        Dim wkParagraphIdx = wkParagraphs.IndexOf(wkParagraph)
        Dim wkAnsParagraphIdx = wkAnsParagraphs.IndexOf(wkAnsParagraph)

        ' Offsets -1, 0 and 1 pair neighbours by position; with the target at index 7 in the work
        ' and 9 in the answer, pairs 6/8, 7/9 and 8/10 are compared.
        For paragraphOffset = -1 To 1

            If Not IsSameSpacingBetween(wkParagraphs(wkParagraphIdx + paragraphOffset),
                                        wkAnsParagraphs(wkAnsParagraphIdx + paragraphOffset)) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Treats missing paragraph properties, or missing spacing, as a match only when both sides
    ''' lack them. Otherwise it compares the line value and its rule, so 240 with rule auto and 240
    ''' with rule exact differ.
    ''' </summary>
    Private Function IsSameSpacingBetween(workP As Paragraph, answerP As Paragraph) As Boolean

        '段落の行間を取得する
        Dim workParagraphProp = workP.Elements(Of ParagraphProperties)().FirstOrDefault()
        Dim answerParagraphProp = answerP.Elements(Of ParagraphProperties)().FirstOrDefault()

        '片方だけプロパティを持っていたらNG
        If (workParagraphProp Is Nothing) Xor (answerParagraphProp Is Nothing) Then _
            Return False

        '両方ともプロパティを持っていなかったらOK
        If (workParagraphProp Is Nothing) And (answerParagraphProp Is Nothing) Then _
            Return True

        '片方だけスペースを持っていたらNG
        If (workParagraphProp.SpacingBetweenLines Is Nothing) Xor
           (answerParagraphProp.SpacingBetweenLines Is Nothing) Then _
            Return False

        '両方とも解答と同じスペースを持っていなくてもOK
        If (workParagraphProp.SpacingBetweenLines Is Nothing) And
           (answerParagraphProp.SpacingBetweenLines Is Nothing) Then _
            Return True

        ' Only the line height and its rule are compared; spacing before and after the paragraph
        ' is not read.
        If Not IsSameVal_OpenXmlSimpleType(workParagraphProp.SpacingBetweenLines.Line,
                                           answerParagraphProp.SpacingBetweenLines.Line) Then _
            Return False

        If Not IsSameVal_OpenXmlSimpleType(workParagraphProp.SpacingBetweenLines.LineRule,
                                           answerParagraphProp.SpacingBetweenLines.LineRule) Then _
            Return False

        Return True

    End Function

End Class

''' <summary>
''' Checks that the first table has as many grid columns as the answer's first table, each within a
''' width margin.
''' </summary>
Public Class Verifier3_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' A work document without tables fails; only the first table of each document is compared.
        If WorkDocument.GetTables().Count = 0 Then _
            Return False

        Dim wkTable = WorkDocument.GetTables().FirstOrDefault()
        Dim wkAnswerTable = AnswerDocument.GetTables().FirstOrDefault()

        Dim wkTableGrid = wkTable.Elements(Of TableGrid)().FirstOrDefault()
        Dim wkAnswerTableGrid = wkAnswerTable.Elements(Of TableGrid)().FirstOrDefault()

        If wkTableGrid.Elements(Of GridColumn)().Count <>
           wkAnswerTableGrid.Elements(Of GridColumn)().Count Then _
            Return False

        '列幅のチェック
        '確認範囲:マージン対象となる最小の列幅以上とする（今回は50）
        For gridIndex = 0 To wkAnswerTableGrid.Elements(Of GridColumn)().Count - 1

            ' gridCol widths are in twentieths of a point, and 50 is passed as the margin, so 2000
            ' against 2040 differs by 40, which is under that margin.
            If Not IsSameVal_OpenXmlSimpleType(
                wkTableGrid.Elements(Of GridColumn)()(gridIndex).Width,
                wkAnswerTableGrid.Elements(Of GridColumn)()(gridIndex).Width,
                50) Then _
                    Return False

        Next

        Return True

    End Function

End Class

''' <summary>
''' Checks that the run holding exactly TargetText, and the runs on either side of it, are styled as
''' in the answer.
''' </summary>
Public Class Verifier3_1_6
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "18時間くらい"

    Protected Overrides Function VerifyInner() As Boolean

        Dim wkTargetParagraph As Paragraph =
            WorkDocument.GetParagraph(TargetText, True, True, True)
        If wkTargetParagraph Is Nothing Then _
            Return False

        Dim wkAnswerTargetParagraph As Paragraph =
            AnswerDocument.GetParagraph(TargetText, True, True, True)

        ' The run is chosen by its first Text equalling TargetText in full, so the phrase is not
        ' found if it is merged into a larger run.
        Dim wkTargetRun = wkTargetParagraph.
                              Elements(Of Run)().
                              FirstOrDefault(Function(t) t.Descendants(Of Text)().FirstOrDefault()?.Text = TargetText)
        Dim wkAnswerTargetRun = wkAnswerTargetParagraph.
                                    Elements(Of Run)().
                                    FirstOrDefault(Function(t) t.Descendants(Of Text)().FirstOrDefault()?.Text = TargetText)

        ' Finding the run in only one document fails, while finding it in neither passes without
        ' further checks.
        If (wkTargetRun Is Nothing) Xor (wkAnswerTargetRun Is Nothing) Then _
            Return False

        If (wkTargetRun Is Nothing) And (wkAnswerTargetRun Is Nothing) Then _
            Return True

        Dim wkRuns = wkTargetParagraph.Elements(Of Run)()
        Dim wkAnswerRuns = wkAnswerTargetParagraph.Elements(Of Run)()

        ' Indexes count only direct Run children of the paragraph, so runs nested in other
        ' elements are not treated as neighbours.
        Dim wkTargetRunIndex = wkRuns.IndexOf(wkTargetRun)
        Dim wkAnswerTargetRunIndex = wkAnswerRuns.IndexOf(wkAnswerTargetRun)

        ' Each run here that has properties must match the answer's run in bold, emphasis and
        ' colour, so the neighbouring runs must stay as the answer's are.
        For elementOffset = -1 To 1

            If Not IsSameRunStyle(wkRuns(wkTargetRunIndex + elementOffset),
                                  wkAnswerRuns(wkAnswerTargetRunIndex + elementOffset)) Then _
                    Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns True when both runs lack properties and False when only one has them. Bold is then
    ''' compared by presence, emphasis by presence and mark type, and colour by theme colour, tint
    ''' and value.
    ''' </summary>
    Private Function IsSameRunStyle(workRun As Run, answerRun As Run) As Boolean

        Dim workRunPros As RunProperties = workRun.RunProperties
        Dim answerRunPros As RunProperties = answerRun.RunProperties

        If (workRunPros Is Nothing AndAlso answerRunPros Is Nothing) Then _
            Return True

        If (workRunPros Is Nothing) Xor (answerRunPros Is Nothing) Then _
            Return False

        ' Bold, emphasis and colour are each compared with the answer's run.
        If (workRunPros.Elements(Of Bold)().Count = 0) <> (answerRunPros.Elements(Of Bold)().Count = 0) Then _
            Return False

        '強調点の有無と種類は解答と同じ
        Dim wkEmphasis As Emphasis = workRunPros.Elements(Of Emphasis)().FirstOrDefault()
        Dim ansEmphasis As Emphasis = answerRunPros.Elements(Of Emphasis)().FirstOrDefault()
        If (wkEmphasis Is Nothing) Xor (ansEmphasis Is Nothing) Then _
            Return False

        ' The emphasis mark type, such as dot or comma, must be the same in both runs.
        If wkEmphasis IsNot Nothing AndAlso wkEmphasis.Val.Value <> ansEmphasis.Val.Value Then _
            Return False

        '下線色は「緑、アクセント6、黒＋基本色25％」
        Dim workColor As Color = workRunPros.Elements(Of Color)().FirstOrDefault()

        Dim answerColor As Color = answerRunPros.Elements(Of Color)().FirstOrDefault()

        If (workColor Is Nothing) Xor (answerColor Is Nothing) Then _
            Return False

        ' Colour attributes are compared only when both runs have a Color element; when neither
        ' does, the runs pass this step.
        If (workColor Is Nothing) AndAlso (answerColor Is Nothing) Then
        Else
            ' Theme colour, tint and hex value are compared separately, so the same visible colour
            ' written as a theme reference in one run and as a plain hex value in the other does
            ' not match.
            If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor) Then _
                Return False

            If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeTint, answerColor.ThemeTint) Then _
                Return False

            If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val) Then _
               Return False
        End If

        Return True

    End Function

End Class
