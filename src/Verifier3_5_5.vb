Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging

Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Only the theme, font scheme and colour scheme names are compared. The fonts and colours
    ''' themselves are not, so a theme with the same names but edited values passes.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workDocument3_5_5 As Theme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        If workDocument3_5_5 Is Nothing Then
            Return False
        End If
        Dim workDocument3_5_5ThemeElements As ThemeElements = workDocument3_5_5.ThemeElements
        If workDocument3_5_5ThemeElements Is Nothing Then
            Return False
        End If

        'AnswerDocumentの値を参照
        Dim answerDocument3_5_5 As Theme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerDocument3_5_5ThemeElements As ThemeElements = answerDocument3_5_5.ThemeElements

        'Themeのそれぞれの各値が一致するか
        If Not IsSameVal_OpenXmlSimpleType(workDocument3_5_5.Name, answerDocument3_5_5.Name, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workDocument3_5_5ThemeElements.FontScheme.Name, answerDocument3_5_5ThemeElements.FontScheme.Name, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workDocument3_5_5ThemeElements.ColorScheme.Name, answerDocument3_5_5ThemeElements.ColorScheme.Name, Nothing) Then
            Return False
        End If
        Return True
    End Function

End Class
