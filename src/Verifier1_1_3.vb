' Finds the paragraph that follows each heading in TargetTexts, in both the work and the answer
' document. It requires the work paragraph's indentation fields and line spacing to equal the
' answer's. GetCandidacyParagraphs returns the paragraphs in heading order, so the two lists are
' compared position by position. A separate mistake check fails when any paragraph found for a
' MistakeTexts entry has an indentation of its own.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier1_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Headings must be found in this order, and for each one the element immediately after it is
    ''' the paragraph that gets checked.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String) From {
        "手編みセーターの作り方"
    }

    Private Shared ReadOnly MistakeTexts As List(Of String) = New List(Of String) From {
        "□準備するもの",
        "手編みセーターの作り方"
    }

    Protected Overrides Function VerifyInner() As Boolean

        ' Nothing means at least one heading was not found in the work document.
        Dim workTargetParas = GetCandidacyParagraphs(WorkDocument)
        If workTargetParas Is Nothing Then Return False

        Dim answerTargetParas = GetCandidacyParagraphs(AnswerDocument)
        ' Equal counts let index i pair each work paragraph with the answer paragraph under the
        ' same heading.
        If workTargetParas.Count <> answerTargetParas.Count Then Return False

        For i As Integer = 0 To answerTargetParas.Count - 1

            Dim workTargetPara As Paragraph = workTargetParas(i)
            Dim answerTargetPara As Paragraph = answerTargetParas(i)

            Dim workPPr As ParagraphProperties = workTargetPara.ParagraphProperties
            If workPPr Is Nothing Then Return False

            Dim answerPPr As ParagraphProperties = answerTargetPara.ParagraphProperties
            Dim workInd As Indentation = workPPr.Indentation

            If workInd Is Nothing Then Return False

            Dim answerInd As Indentation = answerPPr.Indentation
            ' All six values, absolute and character-based, must match; for example, an answer
            ' with Left 420 and LeftChars 200 needs that same pair in the work paragraph.
            If Not IsSameVal_OpenXmlSimpleType(workInd.Left, answerInd.Left) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(workInd.LeftChars, answerInd.LeftChars) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(workInd.Right, answerInd.Right) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(workInd.RightChars, answerInd.RightChars) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(workInd.FirstLineChars, answerInd.FirstLineChars) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(workInd.FirstLine, answerInd.FirstLine) Then Return False
            If Not IsSameSpacingBetween(workPPr, answerPPr) Then Return False

        Next

        Return True
    End Function


    ''' <summary>
    ''' Returns False as soon as a paragraph found for any MistakeTexts entry has an Indentation
    ''' element. Entries that are not found or have no properties are skipped, so True means none of
    ''' them is indented.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        For Each targetText In MistakeTexts

            Dim targetPara = WorkDocument.GetParagraph(targetText, False, False, True)

            If targetPara Is Nothing Then Continue For

            Dim targetPpr = targetPara.ParagraphProperties
            If targetPpr Is Nothing Then Continue For

            Dim targetInd = targetPpr.Indentation
            If targetInd Is Nothing Then Continue For

            Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' Walks the paragraphs once and advances counter only when a paragraph's text exactly equals
    ''' the next expected heading. For each match it takes the element right after the heading. With
    ''' the single entry here, the first exact match yields its successor and the loop stops.
    ''' </summary>
    Private Function GetCandidacyParagraphs(ByVal document As WordprocessingDocument) As List(Of Paragraph)

        Dim paras = document.GetParagraphs()
        Dim counter As Integer = 0
        Dim candidacies As New List(Of Paragraph)

        For Each para In paras
            If TargetTexts(counter).Equals(para.InnerText) Then
                counter += 1
                candidacies.Add(para.ElementsAfter().First())
            End If
            If counter = TargetTexts.Count Then Exit For
        Next

        If candidacies.Count <> TargetTexts.Count Then
            Return Nothing
        Else
            Return candidacies
        End If

    End Function

    ''' <summary>
    ''' Returns False when the work paragraph lacks spacing or a Line value; otherwise both Line and
    ''' LineRule must equal the answer's values.
    ''' </summary>
    Private Function IsSameSpacingBetween(workPPr As ParagraphProperties,
                                 answerPPr As ParagraphProperties) As Boolean

        If workPPr Is Nothing Then Return False
        If workPPr.SpacingBetweenLines Is Nothing Then Return False
        If workPPr.SpacingBetweenLines.Line Is Nothing Then Return False

        If Not workPPr.SpacingBetweenLines.Line.Value.Equals(
             answerPPr.SpacingBetweenLines.Line.Value) Then Return False

        If Not workPPr.SpacingBetweenLines.LineRule.Value.Equals(
             answerPPr.SpacingBetweenLines.LineRule.Value) Then Return False

        Return True

    End Function

End Class
