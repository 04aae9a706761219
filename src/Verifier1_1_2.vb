' Passes only when no direct body paragraph still contains the kana そで and at least one contains
' the kanji 袖; paragraphs nested in tables are not examined.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier1_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim beforeReplaceCount =
            WorkDocument.Body.Elements(Of Paragraph)().Count(Function(p) p.InnerText.Contains("そで"))
        If 0 < beforeReplaceCount Then Return False

        Dim afterReplaceCount = WorkDocument.Body.Elements(Of Paragraph)() _
                                .Count(Function(p) p.InnerText.Contains("袖"))
        If afterReplaceCount <= 0 Then Return False

        Return True

    End Function

End Class
