' Three verifiers each override VerifyInner and return False at the first mismatch, otherwise
' True. Verifier2_4_4 compares the footnote numbering format of the work document's first
' body-level section against the answer document's. Verifier2_5_1 finds the paragraphs between two
' marker texts, requires an inline drawing there, and compares the diagram layout shapes' texts in
' order. Verifier2_5_2 ignores both documents and reads eight display-mark settings through
' Word2013Registry, requiring tab and anchor marks on and all others off.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
'''2.4.4
''' </summary>
Public Class Verifier2_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' Only SectionProperties that are direct children of Body are looked at, so section breaks
        ' inside paragraphs are not considered.
        Dim workSection = WorkDocument.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SectionProperties)().FirstOrDefault()
        Dim answerSection = AnswerDocument.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SectionProperties)().FirstOrDefault()

        If workSection Is Nothing Then
            Return False
        End If

        Dim workFootnotePr = workSection.Elements(Of DocumentFormat.OpenXml.Wordprocessing.FootnoteProperties)().FirstOrDefault()
        Dim answerFootnotePr = answerSection.Elements(Of DocumentFormat.OpenXml.Wordprocessing.FootnoteProperties)().FirstOrDefault()

        If workFootnotePr Is Nothing Then
            Return False
        End If

        ' Only the numbering format value is compared; other footnote properties such as position
        ' or start number may differ and still pass.
        If Not IsSameVal_OpenXmlSimpleType(workFootnotePr.NumberingFormat.Val, answerFootnotePr.NumberingFormat.Val, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class

''' <summary>
'''2.5.1
''' </summary>
Public Class Verifier2_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetBeforeText As String = "果物などで、食物繊維やビタミンを摂取します。"
    Private Const TargetAfterText As String = "3つの栄養素"

    Protected Overrides Function VerifyInner() As Boolean
        'Daigramの数を検証
        If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() <> AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() Then
            Return False
        End If

        ' Nothing means a marker paragraph was not found, while an empty sequence means the
        ' markers were found but nothing lies strictly between them.
        Dim workParagraphs = GetTargetParagraphList(WorkDocument, TargetBeforeText, TargetAfterText)
        If workParagraphs Is Nothing Then
            Return False
        End If
        ' The first paragraph in the range that contains any Drawing is taken, so a picture placed
        ' before the diagram would be picked instead.
        Dim workDiagramParagraph = workParagraphs.FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Any())
        Dim answerParagraphs = GetTargetParagraphList(AnswerDocument, TargetBeforeText, TargetAfterText)
        Dim answerDiagramParagraph = answerParagraphs.FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Any())

        'Daigramがない場合
        If workDiagramParagraph Is Nothing Then
            Return False
        End If

        'インライン図を取得
        Dim workDiagramObj = workDiagramParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().FirstOrDefault()

        ' Inline is set only for drawings laid out in line with text; a floating drawing has an
        ' Anchor instead and fails here.
        If workDiagramObj.Inline Is Nothing Then
            'インライン図ではない
            Return False
        End If

        'SmartArtartのシェイプノードを比較
        Dim workLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        If workLayoutPart Is Nothing Then
            Return False
        End If

        Dim workShapeTree = workLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()

        If workShapeTree Is Nothing Then
            Return False
        End If

        Dim answerShapeTree = answerLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()

        Dim workShapes = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()
        Dim answerShapes = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()

        'Daigramの内容を検証
        Dim workShapeCount = workShapes.Count()
        Dim answerShapeCount = answerShapes.Count()

        If workShapeCount <> answerShapeCount Then
            Return False
        End If

        ' Shapes are matched by position, so the same texts in a different order fail; with three
        ' shapes each, a different text at index 1 returns False.
        For i = 0 To answerShapeCount - 1
            Dim workShapeText = workShapes(i).InnerText
            Dim answerShapeText = answerShapes(i).InnerText

            If Not workShapeText.Equals(answerShapeText) Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Both markers are located by text with GetParagraph, and their positions come from the same
    ''' GetParagraphs list used for filtering.
    ''' </summary>
    Private Function GetTargetParagraphList(document As WordprocessingDocument, beforeText As String, afterText As String) As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)

        Dim beforeP = document.GetParagraph(beforeText, True, False, True)

        If beforeP Is Nothing Then
            Return Nothing
        End If

        Dim beforeIndex = document.GetParagraphs.IndexOf(beforeP)

        Dim afterP = document.GetParagraph(afterText, True, False, True)

        If afterP Is Nothing Then
            Return Nothing
        End If

        Dim afterIndex = document.GetParagraphs.IndexOf(afterP)

        ' Both bounds are exclusive, so the marker paragraphs themselves are left out; if the
        ' after marker comes first, the result is empty.
        Return document.GetParagraphs().Where(Function(t) document.GetParagraphs().IndexOf(t) > beforeIndex AndAlso afterIndex > document.GetParagraphs().IndexOf(t))

    End Function
End Class

''' <summary>
'''2.5.2
''' </summary>
Public Class Verifier2_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Every setting must equal its expected value; the order of checks only decides which failure
    ''' returns first.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' 常に表示する記号 タブ記号
        Dim showTabs = Word2013Registry(Of Integer).ShowTabs.GetRegistoryInfo()

        ' Tab marks must be shown, so 1 is required here while most settings below require 0.
        If showTabs.Value <> 1 Then
            Return False
        End If

        ' 常に表示する記号 スペース
        Dim showSpaces = Word2013Registry(Of Integer).ShowSpaces.GetRegistoryInfo()

        If showSpaces.Value <> 0 Then
            Return False
        End If

        ' 常に表示する記号 段落記号
        Dim showParaMarks = Word2013Registry(Of Integer).ShowParaMarks.GetRegistoryInfo()

        If showParaMarks.Value <> 0 Then
            Return False
        End If

        ' 常に表示する記号 隠し文字
        Dim showHidden = Word2013Registry(Of Integer).ShowHiddenText.GetRegistoryInfo()

        If showHidden.Value <> 0 Then
            Return False
        End If

        ' 常に表示する記号 任意指定のハイフン
        Dim showCondHyphens = Word2013Registry(Of Integer).ShowCondHyphens.GetRegistoryInfo()

        If showCondHyphens.Value <> 0 Then
            Return False
        End If

        ' 常に表示する記号 アンカー記号
        Dim showAnchors = Word2013Registry(Of Integer).ShowAnchors.GetRegistoryInfo()

        ' Anchor marks are the other setting required to be 1.
        If showAnchors.Value <> 1 Then
            Return False
        End If

        ' 常に表示する記号 任意指定の改行
        Dim showOptBreaks = Word2013Registry(Of Integer).ShowOptBreaks.GetRegistoryInfo()

        If showOptBreaks.Value <> 0 Then
            Return False
        End If

        ' 常に表示する記号 すべての編集記号を表示する
        Dim showAllFormatting = Word2013Registry(Of Integer).ShowAllFormatting.GetRegistoryInfo()

        ' Show all formatting must be off, so passing depends on the individual tab and anchor
        ' settings alone rather than on the global switch.
        If showAllFormatting.Value <> 0 Then
            Return False
        End If

        Return True
    End Function
End Class
