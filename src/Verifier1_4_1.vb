' Checks that a floating caption placed beside the picture named by FileName has one of the
' expected caption texts and sits at the same height as in the answer document. In the work
' document, the code goes from the picture's drawing up to its run. It then moves across to the
' first sibling run holding alternate content, down to that run's first graphic, and back up to
' its drawing's anchor. The answer document is walked the same way. The text test runs first, and
' the vertical-offset test decides the result.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "neko2_bp.jpg"
    ''' <summary>
    ''' Two caption texts are accepted: the first matches when the SEQ field's instruction text is
    ''' part of the graphic's text, the second when only the displayed caption is present.
    ''' </summary>
    Private Shared ReadOnly MeanTexts As New List(Of String)({"図  SEQ 図 \* ARABIC 2ロシアンブルー", "図 2ロシアンブルー"})

    Protected Overrides Function VerifyInner() As Boolean
        Dim drawingWork As DocumentFormat.OpenXml.Wordprocessing.Drawing = Me.WorkDocument.GetDrawing(FileName)
        If drawingWork Is Nothing Then
            Return False
        End If
        Dim runWork As DocumentFormat.OpenXml.Wordprocessing.Run = drawingWork.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Run).FirstOrDefault()
        ' Only runs that share a parent with the picture's run are searched, so a caption anchored
        ' in another paragraph is not found and the check fails.
        Dim runWorkList As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Run) = runWork.Parent.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Run).Where(Function(r) 0 < r.Elements(Of DocumentFormat.OpenXml.AlternateContent).Count)
        If runWorkList Is Nothing OrElse runWorkList.Count = 0 Then
            Return False
        End If
        Dim captionRunWork As DocumentFormat.OpenXml.Wordprocessing.Run = runWorkList.FirstOrDefault()
        Dim graphicsWork As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Graphic) = captionRunWork.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic)()
        If graphicsWork Is Nothing OrElse graphicsWork.Count = 0 Then
            Return False
        End If
        Dim captionGraphicWork As DocumentFormat.OpenXml.Drawing.Graphic = graphicsWork.FirstOrDefault()
        Dim captionDrawingWork As DocumentFormat.OpenXml.Wordprocessing.Drawing = captionGraphicWork.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault()
        Dim anchorWork As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = captionDrawingWork.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor).FirstOrDefault()
        If anchorWork Is Nothing Then
            Return False
        End If

        Dim drawingAnswer As DocumentFormat.OpenXml.Wordprocessing.Drawing = Me.AnswerDocument.GetDrawing(FileName)
        ' The answer document is assumed to have the same structure, so none of these lookups is
        ' guarded.
        Dim runAnswer As DocumentFormat.OpenXml.Wordprocessing.Run = drawingAnswer.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Run).FirstOrDefault()
        Dim runAnswerList As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Run) = runAnswer.Parent.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Run).Where(Function(r) 0 < r.Elements(Of DocumentFormat.OpenXml.AlternateContent).Count)
        Dim captionRunAnswer As DocumentFormat.OpenXml.Wordprocessing.Run = runAnswerList.FirstOrDefault()
        Dim graphicsAnswer As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Graphic) = captionRunAnswer.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic)()
        Dim captionGraphicAnswer As DocumentFormat.OpenXml.Drawing.Graphic = graphicsAnswer.FirstOrDefault()
        Dim captionDrawingAnswer As DocumentFormat.OpenXml.Wordprocessing.Drawing = captionGraphicAnswer.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault()
        Dim anchorAnswer As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = captionDrawingAnswer.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor).FirstOrDefault()


        If Not MeanTexts.Contains(captionGraphicWork.InnerText) Then
            Return False
        End If

        '図の縦位置が同一である許容範囲を設定
        Dim workOffset As Integer = CInt(anchorWork.VerticalPosition.PositionOffset.InnerText)
        Dim answerOffset As Integer = CInt(anchorAnswer.VerticalPosition.PositionOffset.InnerText)
        Dim tolerance = 15000
        ' The offsets are compared in EMUs within an inclusive window: for an answer offset of
        ' 100000, any work offset from 85000 to 115000 passes.
        If answerOffset - tolerance > workOffset OrElse answerOffset + tolerance < workOffset Then
            Return False
        End If

        Return True

    End Function

End Class
