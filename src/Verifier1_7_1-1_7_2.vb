' Checks two formatting tasks in a worked Word document. Verifier1_7_1 finds an oval drawing
' anchored at one of two paragraphs and tests its position and size against limits. It then
' requires no fill and an outline whose solid fill is a fixed hex color. Verifier1_7_2 looks at
' one paragraph by index and requires each of two words to sit in its own run with cyan
' highlighting.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing

Public Class Verifier1_7_1
  Inherits AbstractWordprocessingDocumentVerifier

  ''' <summary>
  ''' Holds the expected values for one shape: the paragraph text used to find it, its extent width
  ''' and height, and its horizontal and vertical offsets, all in the EMUs the drawing XML stores.
  ''' </summary>
  Private Class Means
    Public ReadOnly Property MeanText As String
    Public ReadOnly Property ExtentCx As Long
    Public ReadOnly Property ExtentCy As Long
    Public ReadOnly Property PosH As Long
    Public ReadOnly Property PosV As Long

    Public Sub New(meanText As String, extentCx As Long, extentCy As Long, posH As Long, posV As Long)
      Me.MeanText = meanText
      Me.ExtentCx = extentCx
      Me.ExtentCy = extentCy
      Me.PosH = posH
      Me.PosV = posV
    End Sub

  End Class

  Private Const MeanColor As String = "FF0000"
  ''' <summary>
  ''' These are upper size limits and lower offset limits, found through their own paragraph text
  ''' and read by GetMaxMean.
  ''' </summary>
  Private ReadOnly Property MaxMean As New Means("ロジカル・シンキング研修", 4629150, 790575, -619125, 269875)
  ''' <summary>
  ''' These are lower size limits and upper offset limits, read by GetMinMean.
  ''' </summary>
  Private ReadOnly Property MinMean As New Means("おすすめのコース", 1838325, 295275, -57150, 193675)

  Protected Overrides Function VerifyInner() As Boolean
    Dim minDrawing As Wordprocessing.Drawing = Me.GetMinMean()
    Dim maxDrawing As Wordprocessing.Drawing = Me.GetMaxMean()
    ' Either shape alone is enough. When both are found, the shape near the min-limit paragraph is
    ' used.
    If minDrawing Is Nothing AndAlso maxDrawing Is Nothing Then Return False
    Dim drawing As Wordprocessing.Drawing = If(minDrawing Is Nothing, maxDrawing, minDrawing)
    If drawing.Descendants(Of A.NoFill)().FirstOrDefault Is Nothing Then Return False
    Dim outline As A.Outline = drawing.Descendants(Of A.Outline)().FirstOrDefault
    If outline Is Nothing Then Return False
    Dim solidFill As A.SolidFill = outline.Elements(Of A.SolidFill).FirstOrDefault
    If solidFill Is Nothing Then Return False
    Dim rgbColorModelHex As A.RgbColorModelHex = solidFill.Elements(Of A.RgbColorModelHex).FirstOrDefault
    If rgbColorModelHex Is Nothing Then Return False
    If MeanColor.Equals(rgbColorModelHex.Val.Value) = False Then Return False
    Return True
  End Function

  <DebuggerStepThrough()>
  Private Function GetMinMean() As Wordprocessing.Drawing
    Try
      Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(Me.MinMean.MeanText, False, True, True)
      Dim oval As Oval = workParagraph.Descendants(Of Oval)().FirstOrDefault
      Dim alternateContent As AlternateContent = oval.Ancestors(Of AlternateContent)().FirstOrDefault
      Dim mDrawing As Wordprocessing.Drawing = alternateContent.Descendants(Of Wordprocessing.Drawing)().FirstOrDefault
      Dim horizontalPosition As DW.HorizontalPosition = mDrawing.Descendants(Of DW.HorizontalPosition)().FirstOrDefault
      If horizontalPosition.RelativeFrom.Value <> DW.HorizontalRelativePositionValues.Column Then Return Nothing
      ' The offset must be at or below the limit: an offset of -100000 passes against -57150,
      ' while 0 returns Nothing.
      If Long.Parse(horizontalPosition.PositionOffset.Text) > Me.MinMean.PosH Then Return Nothing
      Dim verticalPosition As VerticalPosition = mDrawing.Descendants(Of VerticalPosition)().FirstOrDefault
      If verticalPosition.RelativeFrom.Value <> DW.VerticalRelativePositionValues.Paragraph Then Return Nothing
      If Long.Parse(verticalPosition.PositionOffset.Text) > Me.MinMean.PosV Then Return Nothing
      '幅、高さ
      Dim extent As Extent = mDrawing.Descendants(Of Extent)().FirstOrDefault
      ' Width and height must each be at least the limits; for example, a width of 2000000 passes
      ' against 1838325.
      If Me.MinMean.ExtentCx > extent.Cx.Value Then Return Nothing
      If Me.MinMean.ExtentCy > extent.Cy.Value Then Return Nothing
      Return mDrawing
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  <DebuggerStepThrough()>
  Private Function GetMaxMean() As Wordprocessing.Drawing
    Try
      Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(Me.MaxMean.MeanText, False, True, True)
      Dim oval As Oval = workParagraph.Descendants(Of Oval)().FirstOrDefault
      Dim alternateContent As AlternateContent = oval.Ancestors(Of AlternateContent)().FirstOrDefault
      Dim mDrawing As Wordprocessing.Drawing = alternateContent.Descendants(Of Wordprocessing.Drawing)().FirstOrDefault
      Dim horizontalPosition As DW.HorizontalPosition = mDrawing.Descendants(Of DW.HorizontalPosition)().FirstOrDefault
      If horizontalPosition.RelativeFrom.Value <> DW.HorizontalRelativePositionValues.Column Then Return Nothing
      ' The bounds are the reverse of GetMinMean: both offsets must be at least the limits, so a
      ' horizontal offset of -300000 passes against -619125.
      If Me.MaxMean.PosH > Long.Parse(horizontalPosition.PositionOffset.Text) Then Return Nothing
      Dim verticalPosition As VerticalPosition = mDrawing.Descendants(Of VerticalPosition)().FirstOrDefault
      If verticalPosition.RelativeFrom.Value <> DW.VerticalRelativePositionValues.Paragraph Then Return Nothing
      If Me.MaxMean.PosV > Long.Parse(verticalPosition.PositionOffset.Text) Then Return Nothing
      '幅、高さ
      Dim extent As Extent = mDrawing.Descendants(Of Extent)().FirstOrDefault
      ' Width and height must each be at most the limits, so a width of 5000000 against 4629150
      ' returns Nothing.
      If extent.Cx.Value > Me.MaxMean.ExtentCx Then Return Nothing
      If extent.Cy.Value > Me.MaxMean.ExtentCy Then Return Nothing
      Return mDrawing
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

End Class

Public Class Verifier1_7_2
  Inherits AbstractWordprocessingDocumentVerifier

  ''' <summary>
  ''' This is a zero-based index into the paragraph list, so the 16th paragraph is checked, and the
  ''' guard below needs at least 16 paragraphs.
  ''' </summary>
  Private Const TargetIndex As Integer = 15
  Private ReadOnly Property TargetTexts As New List(Of String)(New String() {"セット", "コース"})

  Protected Overrides Function VerifyInner() As Boolean
    If Me.WorkDocument.Paragraphs.Count <= TargetIndex Then Return False
    Dim paragraph As Paragraph = Me.WorkDocument.Paragraphs(TargetIndex).Source
    For Each targetText As String In Me.TargetTexts
      ' A run matches only if it is a direct child holding exactly one text element equal to the
      ' word. A word split across runs, or nested inside a hyperlink, is not found.
      Dim run As Wordprocessing.Run = _
        paragraph _
        .Elements(Of Wordprocessing.Run) _
        .Where(Function(r) r.Elements(Of Wordprocessing.Text).Count = 1) _
        .Where(Function(r) targetText.Equals(r.Elements(Of Wordprocessing.Text).FirstOrDefault.Text)) _
        .FirstOrDefault
      If run Is Nothing Then Return False
      If run.RunProperties Is Nothing Then Return False
      Dim highlight As Highlight = run.RunProperties.Highlight
      If highlight Is Nothing Then Return False
      ' Every target word must have cyan highlight, and the first one that does not fails the
      ' whole check.
      If highlight.Val.Value <> HighlightColorValues.Cyan Then Return False
    Next
    Return True
  End Function

End Class
