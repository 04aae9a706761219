' Checks the drawings that sit inside tables in the work document against those in the answer. The
' two documents must contain the same number of such drawings. Each pair must also use the same
' preset shape and must agree on whether a soft edge effect is present.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_4
  Inherits AbstractWordprocessingDocumentVerifier

  Protected Overrides Function VerifyInner() As Boolean
    ' A drawing counts only if it has a Table ancestor; drawings elsewhere in the body are
    ' ignored.
    Dim workDrawings As IEnumerable(Of W.Drawing) = (From d As W.Drawing In WorkDocument.Body.Descendants(Of W.Drawing)() Where (d.Ancestors(Of W.Table)().FirstOrDefault() IsNot Nothing))
    Dim answerDrawings As IEnumerable(Of W.Drawing) = (From d As W.Drawing In AnswerDocument.Body.Descendants(Of W.Drawing)() Where (d.Ancestors(Of W.Table)().FirstOrDefault() IsNot Nothing))

    If workDrawings.Count <> answerDrawings.Count Then
      Return False
    End If

    ' Drawings are paired by document order, so the n-th table drawing in each document is
    ' compared.
    For idx As Integer = 0 To workDrawings.Count - 1
      Dim workDrawing As W.Drawing = workDrawings(idx)
      Dim answerDrawing As W.Drawing = answerDrawings(idx)

      Dim workPresetGeometry As PresetGeometry = workDrawing.Descendants(Of PresetGeometry)().FirstOrDefault()
      Dim answerPresetGeometry As PresetGeometry = answerDrawing.Descendants(Of PresetGeometry)().FirstOrDefault()

      If Not IsSameVal_OpenXmlSimpleType(workPresetGeometry.Preset, answerPresetGeometry.Preset, Nothing) Then
        Return False
      End If

      Dim workSoftEdge As SoftEdge = workDrawing.Descendants(Of SoftEdge)().FirstOrDefault()
      Dim answerSoftEdge As SoftEdge = answerDrawing.Descendants(Of SoftEdge)().FirstOrDefault()

      ' Xor fails only when exactly one side has a SoftEdge; the edge's radius is not compared.
      If workSoftEdge Is Nothing Xor answerSoftEdge Is Nothing Then
        Return False
      End If
    Next

    Return True
  End Function
End Class
