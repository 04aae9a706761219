' Checks that a picture was placed inside the text box containing the target sentence, at the same
' paragraph position as in the answer document. The text box's Drawing is found in both documents
' by its paragraph text. Then the paragraph holding the named picture is located, and both the
' paragraph count and that paragraph's position are compared.
Imports System.Linq
Imports System.Text
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Pictures


Public Class Verifier5_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "美味しいワインを手ごろな値段で楽しんでいただけるレストランです"
    Private Const PictureName As String = "フィットチーネ_bp.jpg"

    Protected Overrides Function VerifyInner() As Boolean

        Dim wDrawing As Drawing = GetDrawingByParagraphText(WorkDocument, TargetText)
        Dim aDrawing As Drawing = GetDrawingByParagraphText(AnswerDocument, TargetText)
        If wDrawing Is Nothing Then
            Return False
        End If

        Dim wTextBoxContent As TextBoxContent = wDrawing.Descendants(Of TextBoxContent).FirstOrDefault()
        If wTextBoxContent Is Nothing Then
            Return False
        End If

        Dim aTextBoxContent As TextBoxContent = aDrawing.Descendants(Of TextBoxContent).FirstOrDefault()

        ' The paragraph is picked by the picture's non-visual Name, so a picture with another file
        ' name does not count.
        Dim wPara As Paragraph = wTextBoxContent.Descendants(Of Paragraph).FirstOrDefault(Function(p) p.Descendants(Of NonVisualDrawingProperties).FirstOrDefault(Function(n) n.Name.Value.Equals(PictureName)) IsNot Nothing)
        If wPara Is Nothing Then
            Return False
        End If

        Dim aPara As Paragraph = aTextBoxContent.Descendants(Of Paragraph).FirstOrDefault(Function(p) p.Descendants(Of NonVisualDrawingProperties).FirstOrDefault(Function(n) n.Name.Value.Equals(PictureName)) IsNot Nothing)

        Dim wParagraphs = wTextBoxContent.Elements(Of Paragraph)
        Dim aParagraphs = aTextBoxContent.Elements(Of Paragraph)

        ' Only direct child paragraphs of the text box are counted and indexed, so both documents
        ' must have the same number of them.
        If Not wParagraphs.Count = aParagraphs.Count Then
            Return False
        End If

        If Not wParagraphs.IndexOf(wPara) = aParagraphs.IndexOf(aPara) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the first Drawing in document order whose paragraphs, joined with no separator,
    ''' contain the text. Returns Nothing when text is Nothing or no drawing matches.
    ''' </summary>
    Public Function GetDrawingByParagraphText(document As WordprocessingDocument, text As String) As Drawing

        If text Is Nothing Then
            Return Nothing
        End If

        Dim drawings = document.Document.MainDocumentPart.Document.Descendants(Of Drawing)

        Dim desirableDrawing As Drawing = Nothing
        For Each d In drawings
            Dim stb = New StringBuilder
            For Each p In d.Descendants(Of Paragraph)
                stb.Append(p.InnerText)
            Next

            If stb.ToString().Contains(text) Then
                Return d
            End If

        Next

        Return Nothing

    End Function
End Class
