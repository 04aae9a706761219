' Checks that the work document holds an ellipse drawing placed like the answer's and inside a set
' region. VerifyInner takes the first ellipse drawing in each document from GetEllipseDrawing and
' compares its anchor step by step, returning False at the first mismatch. The steps are wrapping,
' position reference frames, the position point against the corner points in CoordinateList, the
' extent, and the text in the graphic. The corner list is built once and shared through a Shared
' field.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing
Imports Anchor = DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor

Public Class Verifier3_5_7
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetMeanText As String = "100人に聞いた"

    ''' <summary>
    ''' Shared by every instance, so the corner points are created on the first access and then
    ''' reused.
    ''' </summary>
    Private Shared _coordinateList As List(Of System.Drawing.Point)

    Private ReadOnly Property CoordinateList() As List(Of System.Drawing.Point)
        Get
            If _coordinateList Is Nothing Then
                _coordinateList = New List(Of System.Drawing.Point)()

                ' The four corners go around a rectangle with x from -1013460 to -271145 and y
                ' from 864235 to 1654810. The values are in the same units as the anchor's
                ' position offsets (EMUs).
                _coordinateList.Add(New System.Drawing.Point(-271145, 864235))
                _coordinateList.Add(New System.Drawing.Point(-1013460, 864235))
                _coordinateList.Add(New System.Drawing.Point(-1013460, 1654810))
                _coordinateList.Add(New System.Drawing.Point(-271145, 1654810))
            End If

            Return _coordinateList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workEllipseDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = GetEllipseDrawing(WorkDocument)
        If workEllipseDrawing Is Nothing Then Return False
        ' The answer-side lookups are used without null checks, so the answer document must
        ' contain the same ellipse, anchor, wrap-free layout, positions, extent and text.
        Dim answerEllipseDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = GetEllipseDrawing(AnswerDocument)

        Dim workAnchor As Anchor = workEllipseDrawing.Descendants(Of Anchor)().FirstOrDefault()
        If workAnchor Is Nothing Then Return False
        Dim answerAnchor As Anchor = answerEllipseDrawing.Descendants(Of Anchor)().FirstOrDefault()

        Dim workWrapnone As WrapNone = workAnchor.Elements(Of WrapNone)().FirstOrDefault()
        Dim answerWrapnone As WrapNone = answerAnchor.Elements(Of WrapNone)().FirstOrDefault()
        ' 座標以外で不正解な場合
        If workWrapnone Is Nothing Xor answerWrapnone Is Nothing Then Return False

        Dim workHorizontal As HorizontalPosition = workAnchor.Descendants(Of HorizontalPosition)().FirstOrDefault()
        If workHorizontal Is Nothing Then Return False
        Dim answerHorizontal As HorizontalPosition = answerAnchor.Descendants(Of HorizontalPosition)().FirstOrDefault()

        ' The reference frames must match before the raw offset is read, because an offset only
        ' has meaning relative to its frame (for example column versus page).
        If Not IsSameVal_OpenXmlSimpleType(workHorizontal.RelativeFrom, answerHorizontal.RelativeFrom, Nothing) Then Return False
        If workHorizontal.PositionOffset Is Nothing Then Return False
        ' Integer.Parse throws if the offset text is not an integer. For example, offset -500000
        ' gives x = -500000, which lies between the rectangle's x bounds.
        Dim workXPos As Integer = Integer.Parse(workHorizontal.PositionOffset.Text)

        Dim workVertical As VerticalPosition = workAnchor.Descendants(Of VerticalPosition)().FirstOrDefault()
        If workVertical Is Nothing Then Return False
        Dim answerVertical As VerticalPosition = answerAnchor.Descendants(Of VerticalPosition)().FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(workVertical.RelativeFrom, answerVertical.RelativeFrom, Nothing) Then Return False
        If workVertical.PositionOffset Is Nothing Then Return False
        Dim workYPos As Integer = Integer.Parse(workVertical.PositionOffset.Text)

        Dim workPoint As New System.Drawing.Point(workXPos, workYPos)

        Dim regionCoordinateList As List(Of System.Drawing.Point) = CoordinateList

        ' 座標が正しくない場合
        If Not IsInsideGeometry(workPoint, regionCoordinateList) Then Return False


        Dim workExtent As Extent = workAnchor.Descendants(Of Extent)().FirstOrDefault()
        Dim answerExtent As Extent = answerAnchor.Descendants(Of Extent)().FirstOrDefault()
        ' Width and height must equal the answer's exactly; no tolerance is applied.
        If Not IsSameVal_OpenXmlSimpleType(workExtent.Cx, answerExtent.Cx, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workExtent.Cy, answerExtent.Cy, Nothing) Then Return False

        ' InnerText joins all descendant text, so the graphic's whole text must equal the
        ' constant, with no extra characters.
        Dim workGraphic As Graphic = workEllipseDrawing.Descendants(Of Graphic)().FirstOrDefault(Function(t) t.InnerText.Equals(TargetMeanText))
        If workGraphic Is Nothing Then Return False
        Dim answerGraphic As Graphic = answerEllipseDrawing.Descendants(Of Graphic)().FirstOrDefault(Function(t) t.InnerText.Equals(TargetMeanText))

        If Not workGraphic.InnerText.Equals(answerGraphic.InnerText) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the first Drawing in body order that contains an ellipse preset geometry, or Nothing
    ''' if none does.
    ''' </summary>
    Private Function GetEllipseDrawing(ByVal document As Mos2016.Core.WordprocessingDocument) As DocumentFormat.OpenXml.Wordprocessing.Drawing
        For Each drawing As DocumentFormat.OpenXml.Wordprocessing.Drawing In document.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)()
            Dim presetGeometry As PresetGeometry = drawing.Descendants(Of PresetGeometry)().Where(Function(p) p.Preset.Value = ShapeTypeValues.Ellipse).FirstOrDefault()

            If presetGeometry Is Nothing Then
                ' 基本図形（楕円）ではない場合
                Continue For
            End If

            Return drawing
        Next

        Return Nothing
    End Function

End Class
