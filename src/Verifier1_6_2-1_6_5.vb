' Checks a worked Word document against expected results for four tasks, one class for each: a
' hyperlink to a bookmark followed by a given paragraph, a paragraph with its numbering removed, a
' list whose numbering continues across a paragraph, and the theme's font and color schemes. Each
' class overrides VerifyInner from the shared base and reads WorkDocument, plus AnswerDocument
' where it compares the two. A failed check returns False at once.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing

Public Class Verifier1_6_2
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const MeanNextParagraphText As String = "詳細な工程"
  Private Const MeanAnchorName As String = "対応表"
  Private Const MeanLinkText As String = "サンドペーパー対応表"

  Protected Overrides Function VerifyInner() As Boolean
    ' Only the first hyperlink whose internal anchor matches is checked. Hyperlinks with no
    ' anchor, or with a different one, are skipped.
    Dim hyperlink As Hyperlink = _
      Me.WorkDocument.Document.MainDocumentPart.RootElement.Descendants(Of Hyperlink)() _
      .Where(Function(h) h.Anchor IsNot Nothing AndAlso MeanAnchorName.Equals(h.Anchor.Value)) _
      .FirstOrDefault
    If hyperlink Is Nothing Then Return False
    If Not MeanLinkText.Equals(GetText(hyperlink)) Then Return False
    ' The next sibling paragraph after the one holding the link must carry the expected text, so
    ' the link has to sit in the paragraph just before it.
    Dim paragraph As Paragraph = hyperlink.Ancestors(Of Paragraph)().FirstOrDefault
    Dim nextParagraph As Paragraph = paragraph.NextSibling(Of Paragraph)
    If nextParagraph Is Nothing Then Return False
    If Not MeanNextParagraphText.Equals(GetText(nextParagraph)) Then Return False
    Return True
  End Function

End Class

Public Class Verifier1_6_3
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const MeanText As String = "欠損を埋める"

  Protected Overrides Function VerifyInner() As Boolean
    Dim work As Paragraph = Me.WorkDocument.GetParagraph(MeanText, False, True, True)
    ' Numbering properties anywhere under the paragraph fail the check, whether they are on its
    ' own properties or deeper.
    If work.Descendants(Of NumberingProperties).Count <> 0 Then Return False
    Return True
  End Function

  Protected Overrides Function VerifyInnerMistake() As Boolean
    Dim work As Paragraph = Me.WorkDocument.GetParagraph(MeanText, False, True, True)
    ' For the mistake case, the paragraph's style id must match the style id on the same paragraph
    ' in the answer document.
    Dim workStyleId = work.ParagraphProperties.ParagraphStyleId
    Dim ans As Paragraph = Me.AnswerDocument.GetParagraph(MeanText, False, True, True)
    Dim ansStyleId = ans.ParagraphProperties.ParagraphStyleId
    If Me.IsSameVal_OpenXmlLeafElement(workStyleId, ansStyleId) = False Then Return False
    Return True
  End Function
End Class

Public Class Verifier1_6_4
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const MeanText As String = "仕上げ磨き"

  Protected Overrides Function VerifyInner() As Boolean
    Dim paragraph As Paragraph = Me.WorkDocument.GetParagraph(MeanText, False, True, True)
    ' The check passes when the paragraphs just before and just after carry the same numbering id,
    ' which means one list runs on across this paragraph.
    Dim prevNumId As NumberingId = paragraph.PreviousSibling(Of Paragraph)().Descendants(Of NumberingId)().FirstOrDefault
    Dim nextNumId As NumberingId = paragraph.NextSibling(Of Paragraph)().Descendants(Of NumberingId)().FirstOrDefault
    Return Me.IsSameVal_OpenXmlLeafElement(prevNumId, nextNumId)
  End Function

End Class

Public Class Verifier1_6_5
  Inherits AbstractWordprocessingDocumentVerifier

  Protected Overrides Function VerifyInner() As Boolean
    Dim workTheme As A.Theme = Me.WorkDocument.Document.MainDocumentPart.ThemePart.Theme
    If workTheme Is Nothing Then Return False
    Dim workThemeElements As A.ThemeElements = workTheme.ThemeElements
    If workThemeElements Is Nothing Then Return False
    Dim ansTheme As A.Theme = Me.AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
    Dim ansThemeElements As A.ThemeElements = ansTheme.ThemeElements
    ' Only the scheme names are compared with the answer document's theme, not the individual
    ' fonts or colors.
    If Me.IsSameVal_OpenXmlSimpleType(workThemeElements.FontScheme.Name, ansThemeElements.FontScheme.Name, Nothing) = False Then Return False
    If Me.IsSameVal_OpenXmlSimpleType(workThemeElements.ColorScheme.Name, ansThemeElements.ColorScheme.Name, Nothing) = False Then Return False
    Return True
  End Function

End Class
