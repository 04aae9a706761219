' Compares the page borders of a learner's Word document with those of an answer document, section
' by section. VerifyInner collects the SectionProperties elements of both bodies, requires equal
' counts, and pairs them by position before handing each pair to IsSamePageBorders. That method
' reads the first PageBorders child of each section, then checks OffsetFrom and the top, left,
' bottom and right borders in that order, returning False at the first difference. The overall
' result is True only when every pair passes.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Reads WorkDocument and AnswerDocument from the base verifier and does not modify either of them.
''' </summary>
Public Class Verifier1_1_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Sections are matched by position, not by content: with two sections in each document, work
    ''' section 0 is compared with answer section 0 and work section 1 with answer section 1. Two
    ''' documents with no SectionProperties at all pass, because the loop then has nothing to check.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSectionProperties = WorkDocument.Body.Descendants(Of SectionProperties)()
        Dim answerSectionProperties = AnswerDocument.Body.Descendants(Of SectionProperties)()

        ' A different number of sections fails at once, so the border comparison is reached only
        ' when the section counts agree.
        If Not (workSectionProperties.Count() = answerSectionProperties.Count()) Then
            Return False
        End If

        ' Returns on the first section pair whose borders differ, and later pairs are not
        ' examined.
        For i = 0 To workSectionProperties.Count() - 1
            If Not IsSamePageBorders(workSectionProperties(i), answerSectionProperties(i)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Only the work side is checked for missing elements. A work section without PageBorders, or
    ''' without any one of the four edge borders, fails even when the answer section lacks it too.
    ''' Each attribute pair goes through IsSameVal_OpenXmlSimpleType with Nothing as its third
    ''' argument.
    ''' </summary>
    Private Function IsSamePageBorders(workSectionProperties As SectionProperties, answerSectionProperties As SectionProperties) As Boolean
        If workSectionProperties Is Nothing Then
            Return False
        End If
        Dim workPageBorders = workSectionProperties.Elements(Of PageBorders)().FirstOrDefault()
        If workPageBorders Is Nothing Then
            Return False
        End If
        Dim answerPageBorders = answerSectionProperties.Elements(Of PageBorders)().FirstOrDefault()

        ' OffsetFrom sets whether border spacing is measured from the text or from the page edge,
        ' and it is compared before any single border.
        If Not IsSameVal_OpenXmlSimpleType(workPageBorders.OffsetFrom, answerPageBorders.OffsetFrom, Nothing) Then
            Return False
        End If

        ' Each edge compares the same six attributes: Val, Space, Color, ThemeColor, ThemeShade
        ' and Size. A border whose style matches but whose width or theme shade differs still
        ' fails.
        Dim WorkTopBorder = workPageBorders.TopBorder
        If WorkTopBorder Is Nothing Then
            Return False
        End If
        Dim AnswerTopBorder = answerPageBorders.TopBorder
        If Not IsSameVal_OpenXmlSimpleType(WorkTopBorder.Val, AnswerTopBorder.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkTopBorder.Space, AnswerTopBorder.Space, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkTopBorder.Color, AnswerTopBorder.Color, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkTopBorder.ThemeColor, AnswerTopBorder.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkTopBorder.ThemeShade, AnswerTopBorder.ThemeShade, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkTopBorder.Size, AnswerTopBorder.Size, Nothing) Then
            Return False
        End If

        Dim WorkLeftBorder = workPageBorders.LeftBorder
        If WorkLeftBorder Is Nothing Then
            Return False
        End If
        Dim AnswerLeftBorder = answerPageBorders.LeftBorder
        If Not IsSameVal_OpenXmlSimpleType(WorkLeftBorder.Val, AnswerLeftBorder.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkLeftBorder.Space, AnswerLeftBorder.Space, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkLeftBorder.Color, AnswerLeftBorder.Color, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkLeftBorder.ThemeColor, AnswerLeftBorder.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkLeftBorder.ThemeShade, AnswerLeftBorder.ThemeShade, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkLeftBorder.Size, AnswerLeftBorder.Size, Nothing) Then
            Return False
        End If

        Dim WorkBottomBorder = workPageBorders.BottomBorder
        If WorkBottomBorder Is Nothing Then
            Return False
        End If
        Dim AnswerBottomBorder = answerPageBorders.BottomBorder
        If Not IsSameVal_OpenXmlSimpleType(WorkBottomBorder.Val, AnswerBottomBorder.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkBottomBorder.Space, AnswerBottomBorder.Space, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkBottomBorder.Color, AnswerBottomBorder.Color, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkBottomBorder.ThemeColor, AnswerBottomBorder.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkBottomBorder.ThemeShade, AnswerBottomBorder.ThemeShade, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkBottomBorder.Size, AnswerBottomBorder.Size, Nothing) Then
            Return False
        End If

        ' The right edge is checked last, so reaching the final Return means OffsetFrom and all
        ' four edges matched.
        Dim WorkRightBorder = workPageBorders.RightBorder
        If WorkRightBorder Is Nothing Then
            Return False
        End If
        Dim AnswerRightBorder = answerPageBorders.RightBorder
        If Not IsSameVal_OpenXmlSimpleType(WorkRightBorder.Val, AnswerRightBorder.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkRightBorder.Space, AnswerRightBorder.Space, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkRightBorder.Color, AnswerRightBorder.Color, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkRightBorder.ThemeColor, AnswerRightBorder.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkRightBorder.ThemeShade, AnswerRightBorder.ThemeShade, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(WorkRightBorder.Size, AnswerRightBorder.Size, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
