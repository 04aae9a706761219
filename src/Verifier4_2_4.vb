' Checks the drawing whose text contains TargetText, which GetDrawingbyLikeText finds in each
' document. The drawing must be anchored with top-and-bottom wrapping. Its horizontal reference
' frame and alignment and its vertical reference frame must match the answer's. Its vertical
' offset must equal the answer's or fall inside a fixed range. A missing drawing or position
' element fails at once.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "編み始める前に自分のゲージを編んでみて、作品のゲージと照らし合わせましょう。"
    ''' <summary>
    ''' Vertical posOffset bounds in EMUs, kept as text like the offset's text.
    ''' </summary>
    Private Const PositionOffsetMin As String = "100965"
    Private Const PositionOffsetMax As String = "114935"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workDrawing As Drawing = GetDrawingbyLikeText(Me.WorkDocument, TargetText)
        If workDrawing Is Nothing Then
            Return False
        End If

        Dim answerDrawing As Drawing = GetDrawingbyLikeText(Me.AnswerDocument, TargetText)
        If answerDrawing Is Nothing Then
            Return False
        End If

        If workDrawing.Anchor Is Nothing Then
            Return False
        End If

        Dim workAnchor As Anchor = workDrawing.Anchor
        Dim answerAnchor As Anchor = answerDrawing.Anchor

        ' 文字列の折り返し
        If workDrawing.Descendants(Of WrapTopBottom).Count = 0 Then
            Return False
        End If

        ' 横の基準位置
        Dim workHorizontalPosition As HorizontalPosition = workAnchor.Descendants(Of HorizontalPosition)().FirstOrDefault()
        If workHorizontalPosition Is Nothing Then
            Return False
        End If

        Dim answerHorizontalPosition As HorizontalPosition = answerAnchor.Descendants(Of HorizontalPosition)().FirstOrDefault()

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

        If Not IsSameVal_OpenXmlSimpleType(workVerticalPosition.RelativeFrom, answerVerticalPosition.RelativeFrom, Nothing) Then
            Return False
        End If

        ' 位置変更
        If workVerticalPosition.PositionOffset Is Nothing Then
            Return False
        End If
        Dim workText As String = workVerticalPosition.PositionOffset.Text
        Dim answerText As String = answerVerticalPosition.PositionOffset.Text

        ' Identical offset text passes at once, with no parsing and no range check.
        If workText = answerText Then
            Return True
        End If

        ' The offsets are compared as numbers, so "105000" passes and "120000" or "1100000" fails.
        If CLng(workText) < CLng(PositionOffsetMin) OrElse CLng(PositionOffsetMax) < CLng(workText) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the first drawing, in document order, whose Text descendants joined without
    ''' separators contain the given text. Joining lets a sentence that is split across several runs
    ''' of a text box still match. Returns Nothing for a Nothing text or when no drawing matches.
    ''' </summary>
    Public Function GetDrawingbyLikeText(document As Mos2016.Core.WordprocessingDocument, text As String) As Wordprocessing.Drawing

        If text Is Nothing Then
            Return Nothing
        End If

        Dim drawingList As IEnumerable(Of Wordprocessing.Drawing) = document.Document. _
                                                                        MainDocumentPart. _
                                                                        Document. _
                                                                        Descendants(Of Wordprocessing.Drawing)()

        Dim target As Wordprocessing.Drawing = Nothing

        For Each d As Wordprocessing.Drawing In drawingList

            Dim sb As New System.Text.StringBuilder()

            For Each t As Wordprocessing.Text In d.Descendants(Of Wordprocessing.Text)()
                sb.Append(t.Text)
            Next

            ' String.Contains is an ordinal substring test, so the target may be only part of the
            ' drawing's text.
            If sb.ToString().Contains(text) Then
                Return d
            End If

        Next

        Return Nothing

    End Function


End Class
