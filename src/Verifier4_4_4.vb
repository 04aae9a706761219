' Checks the page color task: the work document must contain a w:background element whose Color,
' ThemeColor and ThemeTint match the answer document's, and the first mismatch fails.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_4
    Inherits AbstractWordprocessingDocumentVerifier
    Protected Overrides Function VerifyInner() As Boolean
        Dim workDocumentBackground = WorkDocument.Document.MainDocumentPart.Document.Elements(Of DocumentBackground)().FirstOrDefault()
        ' A missing work background fails at once; the answer's background is not null-checked and
        ' is expected to exist.
        If workDocumentBackground Is Nothing Then Return False
        Dim ansDocumentBackground = AnswerDocument.Document.MainDocumentPart.Document.Elements(Of DocumentBackground)().FirstOrDefault()
        If IsSameVal_OpenXmlSimpleType(workDocumentBackground.Color, ansDocumentBackground.Color, Nothing) = False Then Return False
        '③濃淡の設定が「60%」となっている
        If IsSameVal_OpenXmlSimpleType(workDocumentBackground.ThemeColor, ansDocumentBackground.ThemeColor, Nothing) = False Then Return False
        If IsSameVal_OpenXmlSimpleType(workDocumentBackground.ThemeTint, ansDocumentBackground.ThemeTint, Nothing) = False Then Return False

        Return True
    End Function
End Class
