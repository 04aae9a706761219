' Verifies the line spacing of a block of paragraphs bounded by two marker texts.
' GetTargetParagraphList locates both markers in a document and returns the paragraphs from the
' first marker through the second, inclusive. VerifyInner pairs learner and answer paragraphs by
' position. Spacing elements must be present on both or neither, and when present their Line and
' LineRule values must be equal.
Imports DocumentFormat
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_7_3
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetBeforeText As String = "おおまかには以下の条件を満たすとよいでしょう。"
    Private Const TargetAfterText As String = "ワインの飲み頃"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workTargetParagraphList = GetTargetParagraphList(WorkDocument, TargetBeforeText, TargetAfterText)
        If workTargetParagraphList Is Nothing Then Return False
        Dim answerTargetParagraphList = GetTargetParagraphList(AnswerDocument, TargetBeforeText, TargetAfterText)

        ' Paragraphs are paired by position, taking the count from the learner's range; a
        ' paragraph past the end of the answer's range fails.
        For i As Integer = 0 To workTargetParagraphList.Count - 1
            Dim workParagraph = workTargetParagraphList(i)
            Dim answerParagraph = answerTargetParagraphList(i)
            If answerParagraph Is Nothing Then Return False
            Dim workSpacingBetweenLines = workParagraph.ParagraphProperties?.SpacingBetweenLines
            Dim answerSpacingBetweenLines = answerParagraph.ParagraphProperties?.SpacingBetweenLines
            ' Spacing set on only one side fails, while spacing unset on both lets the paragraph
            ' pass without further checks.
            If workSpacingBetweenLines Is Nothing Xor answerSpacingBetweenLines Is Nothing Then Return False
            If workSpacingBetweenLines Is Nothing AndAlso answerSpacingBetweenLines Is Nothing Then Continue For
            If Not IsSameVal_OpenXmlSimpleType(Of OpenXml.StringValue)(workSpacingBetweenLines.Line, answerSpacingBetweenLines.Line) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(Of OpenXml.EnumValue(Of OpenXml.Wordprocessing.LineSpacingRuleValues))(workSpacingBetweenLines.LineRule, answerSpacingBetweenLines.LineRule) Then Return False
        Next

        Return True
    End Function

    Private Function GetTargetParagraphList(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, ByVal beforeText As String, ByVal afterText As String) As IEnumerable(Of OpenXml.Wordprocessing.Paragraph)
        Dim targetBeforeParagraph = document.GetParagraph(beforeText, True, True, True)
        If targetBeforeParagraph Is Nothing Then Return Nothing
        ' Both marker positions and the range filter use indexes from GetParagraphs, so they share
        ' one ordering.
        Dim targetBeforeParagraphIndex = document.GetParagraphs().IndexOf(targetBeforeParagraph)

        Dim targetAfterParagraph = document.GetParagraph(afterText, True, True, True)
        If targetAfterParagraph Is Nothing Then Return Nothing
        Dim targetAfterParagraphIndex = document.GetParagraphs().IndexOf(targetAfterParagraph)

        ' The range is inclusive at both ends: with the start marker at index 10 and the end
        ' marker at 14, paragraphs 10 through 14 are returned, five in all. The Where query is
        ' lazy, so it runs again, with an IndexOf per paragraph, each time the caller reads from
        ' it.
        Return document.GetParagraphs().Where(Function(t) targetBeforeParagraphIndex <= document.GetParagraphs().IndexOf(t) AndAlso Not document.GetParagraphs().IndexOf(t) > targetAfterParagraphIndex)
    End Function

End Class
