' Checks the page background: the work document must have a DocumentBackground directly under its
' document element, and its Color, ThemeColor and ThemeTint must match the answer document's
' background.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_7
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim work = WorkDocument.Document.MainDocumentPart.Document.Elements(Of DocumentFormat.OpenXml.Wordprocessing.DocumentBackground).FirstOrDefault
        If work Is Nothing Then Return False

        Dim answer = AnswerDocument.Document.MainDocumentPart.Document.Elements(Of DocumentFormat.OpenXml.Wordprocessing.DocumentBackground).FirstOrDefault

        ' All three are compared, so a theme colour with a different tint fails even when the base
        ' colour matches.
        If Not IsSameVal_OpenXmlSimpleType(work.Color, answer.Color) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(work.ThemeColor, answer.ThemeColor) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(work.ThemeTint, answer.ThemeTint) Then Return False

        Return True

    End Function

End Class
