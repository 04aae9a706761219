' Checks a SmartArt edit by comparing the working document's persisted diagram layout part with
' the answer's. The working document must hold exactly one such part. Its shape tree is then
' compared shape by shape, and within each shape paragraph by paragraph on inner text. Shape
' count, shape order, paragraph count and every text must all match the answer.
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const smartArtTitle As String = "簿記の五大要素"

    Protected Overrides Function VerifyInner() As Boolean
        ' Zero parts or several parts both fail here, so the FirstOrDefault call below for the
        ' work part gets that single part.
        If Not Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() = 1 Then
            Return False
        End If

        Dim workPart As DiagramPersistLayoutPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerPart As DiagramPersistLayoutPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        If workPart Is Nothing Then Return False

        Dim work_ShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = workPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()
        If work_ShapeTree Is Nothing Then Return False

        Dim answer_ShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = answerPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()

        Dim work_ShapeList = work_ShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()
        Dim answer_ShapeList = answer_ShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()

        Dim work_Count = work_ShapeList.Count()
        Dim answer_Count = answer_ShapeList.Count()

        If Not work_Count = answer_Count Then Return False

        ' Shapes are paired by position, so the right texts in a different order still fail. For
        ' example, answer texts A,B against work texts B,A return False at index 0.
        For l As Integer = 0 To answer_Count - 1
            Dim work_ParagraphList = work_ShapeList(l).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim answer_ParagraphList = answer_ShapeList(l).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()

            Dim work_ParagraphCount = work_ParagraphList.Count()
            Dim answer_ParagraphCount = answer_ParagraphList.Count()

            If Not work_ParagraphCount = answer_ParagraphCount Then Return False

            For m As Integer = 0 To work_ParagraphCount - 1
                Dim workText As String = work_ParagraphList(m).InnerText
                Dim answerText As String = answer_ParagraphList(m).InnerText

                ' String.Equals is ordinal and case-sensitive, so an extra space or any differing
                ' character in one paragraph fails the whole check.
                If Not workText.Equals(answerText) Then Return False
            Next
        Next

        Return True
    End Function
End Class
