' Checks a picture placement task: the picture after the paragraph found by TargetText must be
' floating, wrapped tightly on both sides and positioned like the answer's. VerifyInner follows
' the same path in both documents: the found paragraph, its next sibling paragraph, that
' paragraph's last run and the single drawing in it. It then compares the picture name, wrap
' setting and horizontal and vertical position. Each work-side step returns False when an element
' is missing, while the answer side is read directly.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports DocumentFormat.OpenXml.Wordprocessing
Imports WordDrawing = DocumentFormat.OpenXml.Wordprocessing.Drawing

Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 模擬試験(1) Word : 問題1-2-5
''' </summary>
Public Class Verifier1_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "害虫"

    ''' <see cref="AbstractVerifier.VerifyInner()"/>
    Protected Overrides Function VerifyInner() As Boolean
        ' The same lookup with the same arguments is repeated for the answer document below, so
        ' both sides resolve to the corresponding paragraph.
        Dim targetPara = WorkDocument.GetParagraph(TargetText, False, True, True)
        If targetPara Is Nothing Then
            Return False
        End If
        Dim nextPara = targetPara.NextSibling(Of Paragraph)

        If nextPara Is Nothing Then
            Return False
        End If

        ' Only the last run of the following paragraph is examined, so a picture in an earlier run
        ' of that paragraph is not found.
        Dim picRun = nextPara.Elements(Of Run).LastOrDefault
        If picRun Is Nothing Then
            Return False
        End If

        Dim drawings = picRun.Elements(Of WordDrawing)

        ' Exactly one drawing is required, because zero means no picture and two or more would
        ' make the choice of drawing ambiguous.
        If drawings.Count <> 1 Then
            Return False
        End If

        Dim workDrawing = drawings.ElementAtOrDefault(0)

        targetPara = AnswerDocument.GetParagraph(TargetText, False, True, True)
        nextPara = targetPara.NextSibling(Of Paragraph)
        picRun = nextPara.Elements(Of Run).LastOrDefault
        Dim answerDrawing = picRun.Elements(Of WordDrawing).FirstOrDefault

        Dim workPictureNvPr = workDrawing.Descendants(Of NonVisualDrawingProperties).FirstOrDefault
        If workPictureNvPr Is Nothing Then
            Return False
        End If
        Dim answerPictureNvPr = answerDrawing.Descendants(Of NonVisualDrawingProperties).FirstOrDefault
        ' Pictureの名前（ファイル名）が異なる場合はNG
        If Not IsSameVal_OpenXmlSimpleType(workPictureNvPr.Name, answerPictureNvPr.Name) Then
            Return False
        End If

        ' An anchor element exists only for a floating picture, so an inline picture fails here.
        Dim workAnchor = workDrawing.Elements(Of Anchor).FirstOrDefault
        If workAnchor Is Nothing Then
            Return False
        End If
        Dim answerAnchor = answerDrawing.Elements(Of Anchor).FirstOrDefault
        Dim workWrapTight = workDrawing.Descendants(Of WrapTight).FirstOrDefault

        If workWrapTight Is Nothing Then
            Return False
        End If

        ' 折り返しが[狭く]に設定されていない場合はNG
        If workWrapTight.WrapText.Value <> WrapTextValues.BothSides Then
            Return False
        End If

        Dim workHorizontalPosition = workAnchor.Elements(Of HorizontalPosition).FirstOrDefault
        If workHorizontalPosition Is Nothing Then
            Return False
        End If
        Dim answerHorizontalPosition = answerAnchor.Elements(Of HorizontalPosition).FirstOrDefault

        ' The horizontal reference frame must match before the offsets are compared, since equal
        ' offsets against different frames place the picture differently.
        If Not IsSameVal_OpenXmlSimpleType(workHorizontalPosition.RelativeFrom, answerHorizontalPosition.RelativeFrom) Then
            Return False
        End If

        Dim workPositionOffsetForH = workHorizontalPosition.Elements(Of PositionOffset).FirstOrDefault
        If workPositionOffsetForH Is Nothing Then
            Return False
        End If
        Dim answerPositionOffsetForH = answerHorizontalPosition.Elements(Of PositionOffset).FirstOrDefault

        ' 位置が異なる場合はNG
        If Not IsSameVal_OpenXmlLeafElement(workPositionOffsetForH, answerPositionOffsetForH) Then

            ' 大きさをコピーしたものであれば位置も一致しているはず
            Dim workExtent = workAnchor.Extent
            Dim answerExtent = answerAnchor.Extent
            ' Reached only when the horizontal offsets differ; the check still passes when width
            ' Cx and height Cy, in EMUs, compare equal to the answer's with the extra argument
            ' 100.
            If Not IsSameVal_OpenXmlSimpleType(workExtent.Cx, answerExtent.Cx, 100) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workExtent.Cy, answerExtent.Cy, 100) Then
                Return False
            End If

        End If

        Dim workVerticalPosition = workAnchor.Elements(Of VerticalPosition).FirstOrDefault

        If workVerticalPosition Is Nothing Then
            Return False
        End If
        Dim answerVerticalPosition = answerAnchor.Elements(Of VerticalPosition).FirstOrDefault

        If Not IsSameVal_OpenXmlSimpleType(workVerticalPosition.RelativeFrom, answerVerticalPosition.RelativeFrom) Then
            Return False
        End If

        Dim workPositionOffsetForV = workVerticalPosition.Elements(Of PositionOffset).FirstOrDefault
        If workPositionOffsetForV Is Nothing Then
            Return False
        End If
        ' Unlike the horizontal case, a differing vertical offset has no extent fallback and
        ' always fails.
        Dim answerPositionOffsetForV = answerVerticalPosition.Elements(Of PositionOffset).FirstOrDefault

        ' 位置が異なる場合はNG
        If Not IsSameVal_OpenXmlLeafElement(workPositionOffsetForV, answerPositionOffsetForV) Then
            Return False
        End If

        Return True
    End Function

End Class
