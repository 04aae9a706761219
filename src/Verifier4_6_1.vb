' Compares the SmartArt text in the work document with the answer document. The work document must
' contain exactly one diagram persisted-layout part. The shape tree from that part is read in each
' document, and shapes are paired by position. A pass needs equal shape counts, equal paragraph
' counts in each pair of shapes, and identical InnerText in each pair of paragraphs. Layout,
' colours and formatting are not compared.
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    '検定でチェックするスマートアートの代替テキスト
    Private Const smartArtTitle As String = "簿記の五大要素"

    Protected Overrides Function VerifyInner() As Boolean

        ' Zero diagrams or more than one diagram both fail, so the first part taken below is the
        ' only one.
        If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count <> 1 Then
            Return False
        End If

        Dim work_diagramPersistLayoutPart As DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault
        Dim answer_diagramPersistLayoutPart As DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault

        If work_diagramPersistLayoutPart Is Nothing Then
            Return False
        End If

        Dim work_shapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = work_diagramPersistLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault
        If work_shapeTree Is Nothing Then
            Return False
        End If

        Dim answer_shapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = answer_diagramPersistLayoutPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree).FirstOrDefault

        ' Only direct Shape children of the shape tree count, and their order in the tree decides
        ' how they are paired with the answer's shapes.
        Dim work_shapelist As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = work_shapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)
        Dim answer_shapelist As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answer_shapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)

        Dim workCount As Integer = work_shapelist.Count
        Dim answerCount As Integer = answer_shapelist.Count

        If workCount <> answerCount Then
            Return False
        End If

        ' Shapes are paired by index, so the same texts in a different shape order fail; for
        ' example, work shapes ["A","B"] against answer ["B","A"] return False.
        For i As Integer = 0 To answerCount - 1
            ' Descendants gathers every DrawingML paragraph in the shape, including nested ones,
            ' in document order.
            Dim work_paragraphList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = work_shapelist(i).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim answer_paragraphList As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = answer_shapelist(i).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()

            Dim work_paragraphCount As Integer = work_paragraphList.Count
            Dim answer_paragraphCount As Integer = answer_paragraphList.Count

            If work_paragraphCount <> answer_paragraphCount Then
                Return False
            End If

            For j As Integer = 0 To work_paragraphCount - 1
                Dim work_text As String = work_paragraphList(j).InnerText
                Dim answer_text As String = answer_paragraphList(j).InnerText
                ' String.Equals is an ordinal, case-sensitive comparison, so an extra space or
                ' different width of a character fails the check.
                If work_text.Equals(answer_text) = False Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
End Class
