' Checks the picture found by the name in TargetText in the work document. Its anchor paragraph
' must not come after the paragraph with AfterParagraphText, and it must be a floating anchor. Its
' text wrapping and its horizontal and vertical positioning must match the answer document's
' picture. Each check returns False on the first mismatch, and the answer picture is read only for
' comparison.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "セーター_bp.png"
    Private Const AfterParagraphText As String = "セーターの編み方"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workDrawing As Drawing = Me.WorkDocument.GetDrawing(TargetText)
        If workDrawing Is Nothing Then
            Return False
        End If

        Dim answerDrawing As Drawing = AnswerDocument.GetDrawing(TargetText)

        ' アンカー位置
        Dim workParagraph As Paragraph = workDrawing.Ancestors(Of Paragraph)().FirstOrDefault()
        Dim workIndex As Integer = WorkDocument.GetParagraphs().IndexOf(workParagraph)

        Dim afterParagraph As Paragraph = WorkDocument.GetParagraph(AfterParagraphText, True, False, True)
        Dim afterIndex As Integer = WorkDocument.GetParagraphs().IndexOf(afterParagraph)

        ' The anchor paragraph may sit at or before the reference paragraph in paragraph order;
        ' for example, anchor index 7 with reference index 9 passes, while anchor index 10 fails.
        If afterIndex < workIndex Then
            Return False
        End If

        Dim workAnchor As Anchor = workDrawing.Anchor
        Dim answerAnchor As Anchor = answerDrawing.Anchor
        ' An inline picture has no Anchor, and wrapping and position exist only on anchored
        ' drawings, so an inline picture fails here.
        If workAnchor Is Nothing Then
            Return False
        End If

        ' 文字列の折り返し
        Dim workWrapSquare As WrapSquare = workAnchor.Elements(Of WrapSquare)().FirstOrDefault()
        ' Without square wrapping, the picture is accepted only in front of the text: BehindDoc
        ' must be false and a WrapNone element must exist.
        If workWrapSquare Is Nothing Then
            If workAnchor.BehindDoc.Value Then
                Return False
            End If

            Dim workWrapPoint As WrapNone = workAnchor.Elements(Of WrapNone)().FirstOrDefault()
            If workWrapPoint Is Nothing Then
                Return False
            End If
        Else
            Dim answerWrapSquare As WrapSquare = answerAnchor.Elements(Of WrapSquare)().FirstOrDefault()

            ' With square wrapping, the WrapText attribute, which sets the sides the text flows
            ' around, must equal the answer's.
            If Not IsSameVal_OpenXmlSimpleType(workWrapSquare.WrapText, answerWrapSquare.WrapText, Nothing) Then
                Return False
            End If
        End If

        ' 横の基準位置
        Dim workHorizontalPosition As HorizontalPosition = workAnchor.Descendants(Of HorizontalPosition)().FirstOrDefault()
        If workHorizontalPosition Is Nothing Then
            Return False
        End If

        Dim answerHorizontalPosition As HorizontalPosition = answerAnchor.Descendants(Of HorizontalPosition)().FirstOrDefault()

        ' RelativeFrom and the HorizontalAlignment element are compared; a horizontal offset value
        ' is not checked.
        If Not IsSameVal_OpenXmlSimpleType(workHorizontalPosition.RelativeFrom, answerHorizontalPosition.RelativeFrom, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlLeafElement(workHorizontalPosition.HorizontalAlignment, answerHorizontalPosition.HorizontalAlignment) Then
            Return False
        End If

        ' 縦の基準位置
        Dim workVerticalPosition As VerticalPosition = workAnchor.Descendants(Of VerticalPosition)().FirstOrDefault()
        If workVerticalPosition Is Nothing Then
            Return False
        End If

        Dim answerVerticalPosition As VerticalPosition = answerAnchor.Descendants(Of VerticalPosition)().FirstOrDefault()

        ' The vertical position is checked the same way as the horizontal one.
        If Not IsSameVal_OpenXmlSimpleType(workVerticalPosition.RelativeFrom, answerVerticalPosition.RelativeFrom, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlLeafElement(workVerticalPosition.VerticalAlignment, answerVerticalPosition.VerticalAlignment) Then
            Return False
        End If

        Return True

    End Function

End Class
