' Verifies a SmartArt diagram. VerifyInner requires exactly one persisted diagram layout part in
' the work document. It compares the shapes in that part's shape tree with the answer's, first by
' count and then by text at each position. VerifyInnerMistake instead checks placement: the first
' paragraph containing a diagram must come after the "before" paragraph that follows the anchor
' paragraph, and before the "after" paragraph.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier3_5_1
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' This DrawingML diagram namespace URI is the value of GraphicData.Uri for SmartArt graphics.
    ''' </summary>
    Private Const GraphicDataUri As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
    Private Const AnchorParagraphText As String = "ただし、天候によっては中止する場合があります。"
    Private Const BeforeParagraphText As String = "マウンテンバイク"
    Private Const AfterParagraphText As String = "マウンテンバイクは、荒地や悪路を走る専門の自転車で坂を駆け下りるスポーツです。"

    Protected Overrides Function VerifyInner() As Boolean

        'DiagramPersistLayoutPart
        If Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count <> 1 Then
            Return False
        End If
        Dim workDiagramPersistLayoutPart As DiagramPersistLayoutPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerDiagramPersistLayoutPart As DiagramPersistLayoutPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        If workDiagramPersistLayoutPart Is Nothing Then
            Return False
        End If

        'ShapeTree
        Dim workShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = workDiagramPersistLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = answerDiagramPersistLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()

        ' Only the direct Shape children of the shape tree are compared.
        Dim workShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)
        Dim answerShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)
        Dim workCount As Integer = workShapes.Count()
        Dim answerCount As Integer = answerShapes.Count()
        If workCount <> answerCount Then
            Return False
        End If

        'SmartArt
        For i As Integer = 0 To answerCount - 1
            Dim workText As String = workShapes(i).InnerText
            Dim answerText As String = answerShapes(i).InnerText
            If Not workText.Equals(answerText) Then
                Return False
            End If
        Next
        Return True
    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean

        'SmartArtを含む段落
        Dim paragraphs = Me.WorkDocument.GetParagraphs()
        ' Only each paragraph's first GraphicData is tested. A paragraph whose first graphic is
        ' something else is skipped, even if it holds a diagram further on.
        Dim firstDiagramParagraph = paragraphs.Where(Function(p) p.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault() IsNot Nothing AndAlso p.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault().Uri.Value.Equals(GraphicDataUri)).FirstOrDefault()

        'アンカーの比較
        Dim anchor As Paragraph = Me.WorkDocument.GetParagraph(AnchorParagraphText, True, False, True)
        ' The anchor's position is used to choose the occurrence of the short "before" text that
        ' comes after the anchor, skipping any earlier occurrences.
        Dim anchorIndex As Integer = paragraphs.IndexOf(anchor)

        'SmartArtの前の段落
        Dim beforeParagraph As Paragraph = Me.WorkDocument.GetParagraphs(BeforeParagraphText, False, False, True).Where(Function(p) anchorIndex < paragraphs.IndexOf(p)).FirstOrDefault()

        'SmartArtの後の段落
        Dim afterParagraph As Paragraph = Me.WorkDocument.GetParagraph(AfterParagraphText, True, False, True)

        'SmartArtを含む段落のインデックス
        Dim firstDiagramParagraphIndex As Integer = paragraphs.IndexOf(firstDiagramParagraph)
        Dim beforeParagraphIndex As Integer = paragraphs.IndexOf(beforeParagraph)
        Dim afterParagraphIndex As Integer = paragraphs.IndexOf(afterParagraph)
        ' For example, with before at 5, the diagram at 6 and after at 7, the check passes. A
        ' diagram at 5, or an after paragraph at 6 with the diagram at 6, fails.
        If firstDiagramParagraphIndex <= beforeParagraphIndex OrElse _
           afterParagraphIndex <= firstDiagramParagraphIndex Then
            Return False
        End If

        Return True
    End Function
End Class
