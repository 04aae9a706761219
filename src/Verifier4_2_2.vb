' Passes when the work document body holds exactly one diagram graphic-data element and the first
' diagram style part of the work document has the same style unique ID as the first one in the
' answer document.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier4_2_2
    Inherits Zalrovan.Mos.Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetObjectUri As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"

    Protected Overrides Function VerifyInner() As Boolean

        ' A count other than one fails before any style is read, whether the body has no diagram
        ' or more than one.
        If WorkDocument _
            .Body _
            .Descendants(Of GraphicData) _
            .Where(Function(g) TargetObjectUri.Equals(g.Uri.Value)) _
            .Count() <> 1 Then

            Return False
        End If
        Dim workGraphicData As GraphicData = WorkDocument _
            .Body _
            .Descendants(Of GraphicData) _
            .FirstOrDefault(Function(g) TargetObjectUri.Equals(g.Uri.Value))
        If workGraphicData Is Nothing Then
            Return False
        End If
        ' Only the first DiagramStylePart of each main document part is compared, and it is taken
        ' as the style of the single diagram.
        Dim workDiagramStylePart As DiagramStylePart = WorkDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault()
        Dim workStyleDefinition As Diagrams.StyleDefinition = workDiagramStylePart.StyleDefinition

        Dim answerGraphicData As GraphicData = AnswerDocument _
            .Body _
            .Descendants(Of GraphicData) _
            .FirstOrDefault(Function(g) TargetObjectUri.Equals(g.Uri.Value))
        Dim answerDiagramStylePart As DiagramStylePart = AnswerDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault()
        Dim answerStyleDefinition As Diagrams.StyleDefinition = answerDiagramStylePart.StyleDefinition

        ' スタイルの一意の識別子
        If Not IsSameVal_OpenXmlSimpleType(workStyleDefinition.UniqueId,
                                           answerStyleDefinition.UniqueId, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
