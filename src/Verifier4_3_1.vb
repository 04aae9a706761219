' Compares a work Word document against an answer document for a diagram placed between two marker
' paragraphs. The persist-layout part counts must match first. The first drawing in the marked
' range must then be inline and have the same width and height as the answer's. Finally, the first
' persist-layout part's shape tree must hold the same number of shapes, with identical text in the
' same order. GetTargetParagraphList supplies the marked range, and any mismatch returns False at
' once.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Marker paragraph texts: the drawing is looked for only in paragraphs strictly between the
    ''' paragraph found for each.
    ''' </summary>
    Private Const TargetBeforeText As String = "フランスの格付け"
    Private Const TargetAfterText As String = "フランスは世界有数のワインの生産地です。"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each check returns False on the first mismatch, so True means every comparison below passed,
    ''' in order.
    ''' </summary>
    Protected Overloads Overrides Function VerifyInner() As Boolean
        ' SmartArtの数が一致していればOK
        If Not WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count =
            AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count Then
            Return False
        End If

        ' The null-conditional covers GetTargetParagraphList returning Nothing when either marker
        ' is absent from the work document. From the range, the first paragraph containing any
        ' Drawing is taken.
        Dim workDrawingParagraph As Paragraph = GetTargetParagraphList(WorkDocument, TargetBeforeText, TargetAfterText)?.FirstOrDefault(
            Function(t) t.Descendants(Of Drawing)().Any())
        Dim answerDrawingParagraph As Paragraph = GetTargetParagraphList(AnswerDocument, TargetBeforeText, TargetAfterText).FirstOrDefault(
            Function(t) t.Descendants(Of Drawing)().Any())

        If workDrawingParagraph Is Nothing Then
            Return False
        End If

        Dim workDrawing As Drawing = workDrawingParagraph.Descendants(Of Drawing)().FirstOrDefault()
        ' Only inline drawings are accepted, since the extent compared below is read from Inline.
        If workDrawing.Inline Is Nothing Then
            Return False
        End If
        Dim answerDrawing As Drawing = answerDrawingParagraph.Descendants(Of Drawing)().FirstOrDefault()

        ' sizeを取得
        If IsNothing(workDrawing.Inline.Extent) Then
            Return False
        End If

        ' 横幅
        If Not IsSameVal_OpenXmlSimpleType(workDrawing.Inline.Extent.Cx, answerDrawing.Inline.Extent.Cx, Nothing) Then
            Return False
        End If

        ' 縦幅
        If Not IsSameVal_OpenXmlSimpleType(workDrawing.Inline.Extent.Cy, answerDrawing.Inline.Extent.Cy, Nothing) Then
            Return False
        End If

        ' Only the first persist-layout part of each document is compared, so with several
        ' diagrams the part order decides which one is checked.
        Dim workFirstDiagramPersistLayout As DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerFirstDiagramPersistLayout As DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        If workFirstDiagramPersistLayout Is Nothing Then
            Return False
        End If

        ' shapeTree
        Dim workShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = workFirstDiagramPersistLayout.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault()
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerFirstShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = answerFirstDiagramPersistLayout.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault()

        ' shape
        Dim workShapeList As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)
        Dim answerShapeList As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answerFirstShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)

        ' shapeの数が一致していればOK
        Dim workShapeCount As Integer = workShapeList.Count()
        Dim answerShapeCount As Integer = answerShapeList.Count()
        If Not workShapeCount = answerShapeCount Then
            Return False
        End If

        ' shapeのテキストが一致していればOK
        For i As Integer = 0 To answerShapeCount - 1

            Dim workShapeText As String = workShapeList(i).InnerText
            Dim answerShapeText As String = answerShapeList(i).InnerText

            ' InnerText joins all text inside the shape, and String.Equals compares it ordinally,
            ' so case and spacing must match exactly.
            If Not (workShapeText.Equals(answerShapeText)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns paragraphs whose index in GetParagraphs is strictly greater than the before marker's
    ''' and strictly less than the after marker's, or Nothing if either marker is not found. For
    ''' example, markers at indexes 3 and 7 yield paragraphs 4, 5 and 6. If the after marker comes
    ''' first, the result is empty.
    ''' </summary>
    Private Function GetTargetParagraphList(document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, beforeText As String, afterText As String) As IEnumerable(Of Paragraph)
        Dim titleBefore As Paragraph = document.GetParagraph(beforeText, True, False, True)
        Dim titleBeforeIndex As Integer
        Dim titleAfter As Paragraph
        Dim titleAfterIndex As Integer

        If titleBefore Is Nothing Then
            Return Nothing
        End If
        titleBeforeIndex = document.GetParagraphs.IndexOf(titleBefore)

        titleAfter = document.GetParagraph(afterText, True, False, True)
        If titleAfter Is Nothing Then
            Return Nothing
        End If
        titleAfterIndex = document.GetParagraphs.IndexOf(titleAfter)

        Return document.GetParagraphs.Where(
            Function(t) document.GetParagraphs.IndexOf(t) > titleBeforeIndex AndAlso
                        titleAfterIndex > document.GetParagraphs.IndexOf(t))
    End Function
End Class
