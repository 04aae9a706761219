Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Checks that the working document's theme matches the answer document's by comparing the theme
''' name, then the font scheme name, then the color scheme name, returning False at the first
''' mismatch.
''' </summary>
Public Class Verifier5_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        'テーマの状態チェック
        Dim work = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        ' A working document without a theme counts as a failed check.
        If work Is Nothing Then Return False
        Dim workElems = work.ThemeElements
        If workElems Is Nothing Then Return False

        Dim answer = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerElems = answer.ThemeElements

        'テーマ
        If Not IsSameVal_OpenXmlSimpleType(work.Name, answer.Name) Then Return False
        'フォント
        If Not IsSameVal_OpenXmlSimpleType(workElems.FontScheme.Name, answerElems.FontScheme.Name) Then Return False
        '色
        If Not IsSameVal_OpenXmlSimpleType(workElems.ColorScheme.Name, answerElems.ColorScheme.Name) Then Return False

        ' Reached only when all three names match.
        Return True
    End Function

End Class
