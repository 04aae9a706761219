' Checks a text box found by its text. Its first run's formatting must match the answer, its
' anchor position must match the answer or fall inside fixed tolerances, and its paragraph must
' not come after the paragraph that opens the next page. VerifyInner walks from the drawing down
' to the graphic and run, then to the anchor's horizontal and vertical positions, and returns
' False at the first mismatch. The Compare overloads chain from run properties to the shadow and
' outline effects. VerifyInnerMistake inspects only the working text box's paragraphs.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "簿記を学ぼう"
    ''' <summary>
    ''' Offsets and margins are in EMUs, the unit of wp:posOffset. Each target is accepted within
    ''' plus or minus its margin.
    ''' </summary>
    Private Const HorizontalOffset As Integer = 2500000
    Private Const HorizontalOffsetMargin As Integer = 150000
    ''' <summary>
    ''' There are two vertical targets. The vertical check picks one from the paragraph two places
    ''' before the drawing's paragraph.
    ''' </summary>
    Private Const VerticalOffsetWithOutSpace As Integer = 274480
    Private Const VerticalOffsetWithSpace As Integer = 650000
    Private Const VerticalOffsetMargin As Integer = 100000
    Private Const NextPageStartText As String = "簿記の五大要素とは"
    Private Const BeforeParagraphText As String = "経理資料を財務諸表といいます。"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workDrawing = Me.WorkDocument.GetDrawingByText(TargetText)
        If workDrawing Is Nothing Then Return False

        Dim answerDrawing = Me.AnswerDocument.GetDrawingByText(TargetText)
        Dim workGraphic As DocumentFormat.OpenXml.Drawing.Graphic = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic).FirstOrDefault()
        If workGraphic Is Nothing Then Return False
        Dim answerGraphic As DocumentFormat.OpenXml.Drawing.Graphic = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic).FirstOrDefault()

        Dim workRun As Run = workGraphic.Descendants(Of Run)().FirstOrDefault()
        If workRun Is Nothing Then Return False

        Dim answerRun As Run = answerGraphic.Descendants(Of Run)().FirstOrDefault()

        ' Run formatting is checked first, so a colour, shadow or outline mismatch ends the check
        ' before any position is read.
        If Not Compare(workRun, answerRun) Then Return False

        Dim workAnchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = workDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().FirstOrDefault()
        If workAnchor Is Nothing Then Return False
        Dim answerAnchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = answerDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().FirstOrDefault()

        Dim workHorizontalPosition = workAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition)().FirstOrDefault()
        If workHorizontalPosition Is Nothing Then Return False
        Dim answerHorizontalPosition = answerAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition)().FirstOrDefault()

        ' There are two ways to pass. If RelativeFrom matches the answer, alignment must be
        ' present on both sides or on neither, and when present its text must be identical.
        ' Otherwise the box must use an absolute offset relative to the column.
        If IsSameVal_OpenXmlSimpleType(workHorizontalPosition.RelativeFrom, answerHorizontalPosition.RelativeFrom, Nothing) Then
            If workHorizontalPosition.HorizontalAlignment Is Nothing Xor answerHorizontalPosition.HorizontalAlignment Is Nothing Then Return False
            If workHorizontalPosition.HorizontalAlignment IsNot Nothing AndAlso answerHorizontalPosition.HorizontalAlignment IsNot Nothing Then
                If Not workHorizontalPosition.HorizontalAlignment.Text.Equals(answerHorizontalPosition.HorizontalAlignment.Text) Then Return False
            End If
        Else
            If Not workHorizontalPosition.RelativeFrom.Value = DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalRelativePositionValues.Column Then Return False
            If workHorizontalPosition.PositionOffset Is Nothing Then Return False
            Dim number As Integer = Integer.Parse(workHorizontalPosition.PositionOffset.Text)
            ' The accepted range is 2350000 to 2650000 inclusive. For example, 2400000 passes and
            ' 2700000 fails.
            If number < HorizontalOffset - HorizontalOffsetMargin OrElse HorizontalOffset + HorizontalOffsetMargin < number Then Return False
        End If

        Dim workVerticalPosition = workAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition)().FirstOrDefault()
        If workVerticalPosition Is Nothing Then Return False
        Dim answerVerticalPosition = answerAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition)().FirstOrDefault()

        ' Mirrors the horizontal check, except that Paragraph is the only reference accepted for
        ' an absolute offset.
        If IsSameVal_OpenXmlSimpleType(workVerticalPosition.RelativeFrom, answerVerticalPosition.RelativeFrom, Nothing) Then
            If workVerticalPosition.VerticalAlignment Is Nothing Xor answerVerticalPosition.VerticalAlignment Is Nothing Then Return False
            If workVerticalPosition.VerticalAlignment IsNot Nothing AndAlso answerVerticalPosition.VerticalAlignment IsNot Nothing Then
                If Not workVerticalPosition.VerticalAlignment.Text.Equals(answerVerticalPosition.VerticalAlignment.Text) Then Return False
            End If
        Else
            If Not workVerticalPosition.RelativeFrom.Value = DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalRelativePositionValues.Paragraph Then Return False
            If workVerticalPosition.PositionOffset Is Nothing Then Return False
            Dim number As Integer = Integer.Parse(workVerticalPosition.PositionOffset.Text)
            Dim paragraph = workDrawing.Ancestors(Of Paragraph)().FirstOrDefault()

            ' The band depends on layout. If the paragraph two siblings before the drawing's
            ' paragraph contains BeforeParagraphText, the band is 550000 to 750000. Otherwise it
            ' is 174480 to 374480. For example, an offset of 300000 passes only in the second
            ' case.
            If paragraph.PreviousSibling(Of Paragraph)().PreviousSibling(Of Paragraph)().InnerText.Contains(BeforeParagraphText) Then
                If number < VerticalOffsetWithSpace - VerticalOffsetMargin Then Return False
                If VerticalOffsetWithSpace + VerticalOffsetMargin < number Then Return False
            Else
                If number < VerticalOffsetWithOutSpace - VerticalOffsetMargin Then Return False
                If VerticalOffsetWithOutSpace + VerticalOffsetMargin < number Then Return False
            End If
        End If

        '図が含まれている段落の次ページの段落より前にあるかチェック
        Dim workParagraph As Paragraph = workDrawing.Ancestors(Of Paragraph)().FirstOrDefault()
        Dim nextPageParagraph As Paragraph = Me.WorkDocument.GetParagraph(NextPageStartText, True, False, True)

        ' Uses body index order: the check fails only when the next-page paragraph's index is
        ' smaller than the drawing paragraph's.
        If Me.WorkDocument.Body.IndexOf(nextPageParagraph) < Me.WorkDocument.Body.IndexOf(workParagraph) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' No answer document is read here. Returns False when the drawing, graphic or text box content
    ''' is missing, or when any paragraph in the box has no Text descendant (for example an empty
    ''' line). Otherwise returns True.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workDrawing = Me.WorkDocument.GetDrawingByText(TargetText)
        If workDrawing Is Nothing Then Return False

        Dim workGraphic As DocumentFormat.OpenXml.Drawing.Graphic = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic).FirstOrDefault()
        If workGraphic Is Nothing Then Return False

        Dim workTextBoxContent As TextBoxContent = workGraphic.Descendants(Of TextBoxContent).FirstOrDefault()
        If workTextBoxContent Is Nothing Then Return False

        If workTextBoxContent.Descendants(Of Paragraph).FirstOrDefault(Function(p) p.Descendants(Of Text)().FirstOrDefault() Is Nothing) IsNot Nothing Then Return False


        Return True
    End Function

    ''' <summary>
    ''' Compares the first RunProperties of each run. Colour is compared only when both sides set
    ''' it, so a colour on one side alone does not fail. The shadow and outline overloads, by
    ''' contrast, fail when only one side has the effect.
    ''' </summary>
    Private Function Compare(workRun As Run, answerRun As Run) As Boolean
        Dim work_RunProperties = workRun.Descendants(Of RunProperties)().FirstOrDefault()
        Dim answer_RunProperties = answerRun.Descendants(Of RunProperties)().FirstOrDefault()

        If work_RunProperties Is Nothing OrElse answer_RunProperties Is Nothing Then Return False

        If work_RunProperties.Color IsNot Nothing AndAlso answer_RunProperties.Color IsNot Nothing Then
            If Not work_RunProperties.Color.Val.Value.Equals(answer_RunProperties.Color.Val.Value) Then Return False
        End If

        If Not Compare(work_RunProperties.Shadow14, answer_RunProperties.Shadow14) Then Return False
        If Not Compare(work_RunProperties.TextOutlineEffect, answer_RunProperties.TextOutlineEffect) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Both absent counts as a match, and exactly one absent as a mismatch. When both exist,
    ''' alignment, blur radius, distance, direction, element name and RGB colour must all be equal.
    ''' Each of these attributes and the RGB colour child must be present on both, because .Value
    ''' and .Val are read directly.
    ''' </summary>
    Private Function Compare(workShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow, answerShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow) As Boolean
        If workShadow Is Nothing AndAlso answerShadow Is Nothing Then
            Return True
        ElseIf workShadow Is Nothing Then
            Return False
        ElseIf answerShadow Is Nothing Then
            Return False
        End If

        If Not workShadow.Alignment.Value.Equals(answerShadow.Alignment.Value) Then Return False
        If Not workShadow.BlurRadius.Value.Equals(answerShadow.BlurRadius.Value) Then Return False
        If Not workShadow.DistanceFromText.Value.Equals(answerShadow.DistanceFromText.Value) Then Return False
        If Not workShadow.DirectionAngle.Value.Equals(answerShadow.DirectionAngle.Value) Then Return False
        If Not workShadow.XmlQualifiedName.Equals(answerShadow.XmlQualifiedName) Then Return False
        If Not workShadow.RgbColorModelHex.Val.Value.Equals(answerShadow.RgbColorModelHex.Val.Value) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Uses the same absence rule as the shadow overload. When both exist, alignment, cap type,
    ''' compound type, line width and element name must match, and those attributes must be present
    ''' on both. Child elements of the outline, such as its fill, are not compared.
    ''' </summary>
    Private Function Compare(workOutline As TextOutlineEffect, answerOutline As TextOutlineEffect) As Boolean
        If workOutline Is Nothing AndAlso answerOutline Is Nothing Then
            Return True
        ElseIf workOutline Is Nothing Then
            Return False
        ElseIf answerOutline Is Nothing Then
            Return False
        End If

        If Not workOutline.Alignment.Value.Equals(answerOutline.Alignment.Value) Then Return False
        If Not workOutline.CapType.Value.Equals(answerOutline.CapType.Value) Then Return False
        If Not workOutline.Compound.Value.Equals(answerOutline.Compound.Value) Then Return False
        If Not workOutline.LineWidth.Value.Equals(answerOutline.LineWidth.Value) Then Return False
        If Not workOutline.XmlQualifiedName.Equals(answerOutline.XmlQualifiedName) Then Return False

        Return True
    End Function
End Class
