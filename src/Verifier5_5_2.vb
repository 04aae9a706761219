' Grades a work document against an answer document for a task in which four step texts must end
' up inside a drawingml diagram rather than in body paragraphs. VerifyInner requires exactly one
' diagram layout part in the work file. It then walks that part's shape tree beside the answer's,
' matching the shape count and, for each shape, the text of every paragraph in order.
' VerifyInnerMistake separately checks that no step text is left as a document paragraph. It also
' checks that the paragraph holding the diagram graphic still sits between the given preceding and
' following paragraphs.
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Graphic data URI for drawingml diagrams; a body paragraph whose drawing carries this URI is
    ''' treated as the paragraph that anchors the diagram.
    ''' </summary>
    Private Const UriText As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
    Private Const BeforeParagraphText As String = "おいしい入れ方（煎茶の場合）"
    Private Const AfterParagraphText As String = "お茶に使用する水はお茶の味を左右します。"
    Private Shared ReadOnly TargetParagraphTextList As New List(Of String)({"茶葉を急須に入れる（１人当たり２ｇ程度）",
                                                                           "お湯を湯呑へそそぎ、お湯を７０度程度まで冷ます",
                                                                           "湯呑のお湯を急須に入れ、１分程度静かに待つ",
                                                                           "急須から湯呑へ少しずつそそぐ"})

    Protected Overrides Function VerifyInner() As Boolean
        ' Diagramが１つであること
        If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() <> 1 Then Return False

        Dim workDiagramLayoutEditPart As DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerDiagramLayoutEditPart As DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        If workDiagramLayoutEditPart Is Nothing Then Return False

        ' Diagんすが構成するShapeが一致すること
        Dim workShapeTree As ShapeTree = workDiagramLayoutEditPart.RootElement.Elements(Of ShapeTree)().FirstOrDefault()
        If workShapeTree Is Nothing Then Return False
        Dim answerShapeTree As ShapeTree = answerDiagramLayoutEditPart.RootElement.Elements(Of ShapeTree)().FirstOrDefault()

        ' Shapes are matched by position, so the work diagram must list its shapes in the same
        ' order as the answer. Indexing these sequences below walks them from the start on each
        ' access.
        Dim workShapeList As IEnumerable(Of Shape) = workShapeTree.Elements(Of Shape)()
        Dim answerShapeList As IEnumerable(Of Shape) = answerShapeTree.Elements(Of Shape)()
        Dim workShapeCount As Integer = workShapeList.Count()
        Dim answerShapeCount As Integer = answerShapeList.Count()
        If workShapeCount <> answerShapeCount Then Return False

        ' Shapeが構成する各Paragraphが一致すること
        For i As Integer = 0 To answerShapeCount - 1
            Dim workParagraphList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = workShapeList(i).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim answerParagraphList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = answerShapeList(i).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim workParagraphCount As Integer = workParagraphList.Count()
            Dim answerParagraphCount As Integer = answerParagraphList.Count()
            ' A shape with an extra or missing paragraph fails before any text is compared.
            If workParagraphCount <> answerParagraphCount Then Return False

            For j As Integer = 0 To workParagraphCount - 1
                Dim workString As String = workParagraphList(j).InnerText
                Dim answerString As String = answerParagraphList(j).InnerText
                ' An exact ordinal comparison of each paragraph's concatenated text, so any extra
                ' space or changed character fails.
                If Not workString.Equals(answerString) Then Return False
            Next
        Next

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' 各文字列が段落として残っていないこと
        For Each targetParagraphText As String In TargetParagraphTextList
            ' Finding any of the four step texts still present as a document paragraph fails the
            ' check.
            If WorkDocument.GetParagraph(targetParagraphText, True, False, True) IsNot Nothing Then Return False
        Next

        ' 図の入った段落と紐づくParagraphが入れ替わっていないこと
        Dim targetParagraph As Paragraph = WorkDocument.GetParagraphs().FirstOrDefault(Function(p) p.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault(Function(g) g.Uri.Value.Equals(UriText)) IsNot Nothing)
        If targetParagraph Is Nothing Then Return False
        ' These are the nearest sibling paragraphs, so other sibling kinds such as tables between
        ' them are skipped. The neighbours are checked by containment of the expected text, not by
        ' equality.
        Dim previousParagraph As Paragraph = targetParagraph.PreviousSibling(Of Paragraph)
        Dim nextParagraph As Paragraph = targetParagraph.NextSibling(Of Paragraph)
        If previousParagraph Is Nothing OrElse Not previousParagraph.InnerText.Contains(BeforeParagraphText) Then Return False
        If nextParagraph Is Nothing OrElse Not nextParagraph.InnerText.Contains(AfterParagraphText) Then Return False

        Return True
    End Function
End Class
