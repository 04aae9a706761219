' Checks a replacement on the learner document alone: it fails if any body paragraph still
' contains 葡萄, and passes only when at least one contains ぶどう.
Imports DocumentFormat
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' すべて葡萄 → ぶどうに置換
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' Elements reads only the direct children of Body, so text inside tables is not examined.
        If WorkDocument.Body.Elements(Of OpenXml.Wordprocessing.Paragraph)().Count(Function(p) p.InnerText.Contains("葡萄")) > 0 Then
            Return False
        End If
        If Not WorkDocument.Body.Elements(Of OpenXml.Wordprocessing.Paragraph)().Count(Function(p) p.InnerText.Contains("ぶどう")) > 0 Then
            Return False
        End If

        Return True
    End Function

End Class
