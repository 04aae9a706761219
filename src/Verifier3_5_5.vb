' Checks that the work document's theme matches the answer's. It compares the theme name, then the
' font scheme name, then the color scheme name, and fails at the first difference. Scheme contents
' are never compared, so a matching theme with a differently named color scheme fails only at the
' third check.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging

Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' A null Theme or ThemeElements in the work document fails before any comparison.
        Dim workTheme As Theme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        If workTheme Is Nothing Then
            Return False
        End If
        Dim workThemeElements As ThemeElements = workTheme.ThemeElements
        If workThemeElements Is Nothing Then
            Return False
        End If

        'AnswerDocumentの値を参照
        Dim answerTheme As Theme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerThemeElements As ThemeElements = answerTheme.ThemeElements

        'Themeのそれぞれの各値が一致するか
        If Not IsSameVal_OpenXmlSimpleType(workTheme.Name, answerTheme.Name, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.FontScheme.Name, answerThemeElements.FontScheme.Name, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Name, answerThemeElements.ColorScheme.Name, Nothing) Then
            Return False
        End If
        Return True
    End Function

End Class
