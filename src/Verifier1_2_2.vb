' Checks paragraph-mark formatting around two target paragraphs in the learner's document against
' the answer document, and also looks for that formatting on other paragraphs. VerifyInner calls
' VerifyInnerImpl once for each entry in TargetTexts. VerifyInnerImpl compares Bold presence and
' colour for the target and its two neighbours. VerifyInnerMistake takes its reference colour from
' the answer's BaseText paragraph and fails when any other work paragraph has a bold mark in that
' colour.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The answer paragraph with this text supplies the reference colour, and VerifyInnerMistake
    ''' skips the matching work paragraph.
    ''' </summary>
    Private ReadOnly BaseText As String = "人気の野菜ベスト3"
    ''' <summary>
    ''' Filled once in the constructor. Its order decides which target is verified first.
    ''' </summary>
    Private ReadOnly TargetTexts As List(Of String)

    Public Sub New()
        MyBase.New()
        TargetTexts = New List(Of String)
        TargetTexts.Add("野菜作りのポイント")
        TargetTexts.Add("野菜の収穫時期")
    End Sub

    Protected Overrides Function VerifyInner() As Boolean
        For Each target In TargetTexts
            If Not VerifyInnerImpl(target) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns False only for a work paragraph outside TargetTexts and BaseText whose mark has a
    ''' Bold element and a Color equal to the answer's in ThemeColor, ThemeTint and Val. Paragraphs
    ''' with no properties, no mark, no Bold or no Color are skipped.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim anspp = AnswerDocument.GetParagraph(BaseText, True, True, True)
        Dim ansppr = anspp.ParagraphProperties
        Dim ansparamark = ansppr.ParagraphMarkRunProperties
        Dim anscolor = ansparamark.Elements(Of Color)().FirstOrDefault()
        For Each para In WorkDocument.Paragraphs
            If TargetTexts.Contains(para.Text) OrElse
                BaseText.Equals(para.Text) Then
            Else
                Dim ppr = para.ParagraphProperties
                If ppr Is Nothing Then
                    Continue For
                End If
                Dim paramark = ppr.ParagraphMarkRunProperties
                If paramark Is Nothing Then
                    Continue For
                End If
                ' Only the presence of a Bold element counts here, not its value.
                If paramark.Elements(Of Bold)().Count = 0 Then
                    Continue For
                End If
                Dim paraColor As Color = paramark.Elements(Of Color)().FirstOrDefault()
                If paraColor Is Nothing AndAlso anscolor Is Nothing Then
                    Continue For
                End If
                ' If either colour is missing, nothing can match, so the paragraph is skipped.
                If paraColor Is Nothing OrElse anscolor Is Nothing Then
                    Continue For
                End If
                If Not IsSameVal_OpenXmlSimpleType(paraColor.ThemeColor, anscolor.ThemeColor, Nothing) Then
                    Continue For
                End If
                If Not IsSameVal_OpenXmlSimpleType(paraColor.ThemeTint, anscolor.ThemeTint, Nothing) Then
                    Continue For
                End If
                If Not IsSameVal_OpenXmlSimpleType(paraColor.Val, anscolor.Val, Nothing) Then
                    Continue For
                End If

                ' All three colour attributes matched, so a single such paragraph is enough to
                ' fail.
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' The target is found by text in both documents. Then the paragraphs one before, at and one
    ''' after each found index are compared pairwise. For example, with the target at work index 7
    ''' and answer index 9, work paragraphs 6, 7 and 8 are compared with answer paragraphs 8, 9 and
    ''' 10.
    ''' </summary>
    Private Function VerifyInnerImpl(targetText As String) As Boolean
        Dim pwork = WorkDocument.GetParagraph(targetText, True, True, True)
        If pwork Is Nothing Then
            Return False
        End If

        Dim panswer = AnswerDocument.GetParagraph(targetText, True, True, True)


        Dim widx = WorkDocument.GetParagraphs().IndexOf(pwork)
        Dim aidx = AnswerDocument.GetParagraphs().IndexOf(panswer)

        ' offset takes the values -1, 0 and 1 in turn.
        Dim offset As Integer = -1
        Do
            Dim wpara = WorkDocument.GetParagraphs()(widx + offset)
            Dim apara = AnswerDocument.GetParagraphs()(aidx + offset)
            Dim wppr = wpara.ParagraphProperties
            Dim appr = apara.ParagraphProperties
            ' If both sides lack something, that counts as a match, and if only one side lacks it,
            ' the check fails. This rule applies to the properties, the mark and the Color.
            If wppr Is Nothing AndAlso appr Is Nothing Then

            Else
                If wppr Is Nothing OrElse appr Is Nothing Then
                    Return False
                End If
                Dim wparamark = wppr.ParagraphMarkRunProperties
                Dim aparamark = appr.ParagraphMarkRunProperties
                If wparamark Is Nothing AndAlso aparamark Is Nothing Then

                Else
                    If wparamark Is Nothing OrElse aparamark Is Nothing Then
                        Return False
                    End If


                    ' Bold in the learner's paragraph mark must be as in the answer's.
                    If (wparamark.Elements(Of Bold)().Count = 0) <> (aparamark.Elements(Of Bold)().Count = 0) Then
                        Return False
                    End If

                    Dim wcolor As Color = wparamark.Elements(Of Color)().FirstOrDefault()
                    Dim acolor As Color = aparamark.Elements(Of Color)().FirstOrDefault()
                    If wcolor Is Nothing AndAlso acolor Is Nothing Then

                    Else
                        If wcolor Is Nothing OrElse acolor Is Nothing Then
                            Return False
                        End If
                        If Not IsSameVal_OpenXmlSimpleType(wcolor.ThemeColor, acolor.ThemeColor, Nothing) Then
                            Return False
                        End If
                        If Not IsSameVal_OpenXmlSimpleType(wcolor.ThemeTint, acolor.ThemeTint, Nothing) Then
                            Return False
                        End If
                        If Not IsSameVal_OpenXmlSimpleType(wcolor.Val, acolor.Val, Nothing) Then
                            Return False
                        End If
                    End If
                End If
            End If
            offset += 1
        Loop While (offset <= 1)

        Return True

    End Function

End Class
