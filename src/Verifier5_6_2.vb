' Checks list numbering on four fixed paragraphs. Each must resolve to a numbering level whose
' number text, start value and indents match the same paragraph's level in the answer document.
' GetTargetParagraphList finds the paragraphs in list order, GetLevel follows each paragraph's
' numbering reference into the numbering part, and IsSameParagraphLevel compares the two levels
' found. The first difference returns False.
Option Strict On
Option Explicit On

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_6_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Shared, so the list is built once on first use and reused by every instance of the class.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("5F　PC")
                _targetParagraphTextList.Add("メール・ビジネス文書")
                _targetParagraphTextList.Add("MS Office（基礎）")
                _targetParagraphTextList.Add("MS Office（応用）")

            End If
            Return _targetParagraphTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        ' Both lists follow TargetParagraphTextList order, so index i refers to the same paragraph
        ' in each document.
        Dim workParagraphList = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, True)
        Dim answerParagraphList = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, True)

        If workParagraphList Is Nothing Then Return False
        If Not workParagraphList.Count = answerParagraphList.Count Then Return False

        For index As Integer = 0 To workParagraphList.Count - 1

            Dim workPara = workParagraphList(index)
            Dim answerPara = answerParagraphList(index)

            If Not IsSameParagraphLevel(workPara, answerPara) Then Return False
        Next
        Return True
    End Function

    Private Function IsSameParagraphLevel(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean


        '段落レベル
        Dim workLevel = GetLevel(WorkDocument, workParagraph)
        Dim answerLevel = GetLevel(AnswerDocument, answerParagraph)

        ' If neither paragraph is numbered, that counts as a match; if only one is numbered, the
        ' check fails.
        If workLevel Is Nothing Xor answerLevel Is Nothing Then Return False
        If workLevel Is Nothing AndAlso answerLevel Is Nothing Then Return True

        '番号書式
        If Not IsSameVal_OpenXmlLeafElement(workLevel.LevelText, answerLevel.LevelText) Then Return False
        '開始番号
        If workLevel.StartNumberingValue Is Nothing Xor answerLevel.StartNumberingValue Is Nothing Then Return False
        ' A start value absent on both sides passes; when both exist, their Val must be equal.
        If Not workLevel.StartNumberingValue Is Nothing AndAlso Not answerLevel.StartNumberingValue Is Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workLevel.StartNumberingValue.Val, answerLevel.StartNumberingValue.Val) Then Return False

        End If
        'インデント
        Dim workIndentation = workLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault.Indentation
        Dim answerIndentation = answerLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault.Indentation

        If workIndentation Is Nothing Then Return False

        ' Indents come from the paragraph properties stored inside the level, not from the
        ' paragraph itself, and Left, Right and Hanging must all match.
        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Left, answerIndentation.Left) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Right, answerIndentation.Right) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Hanging, answerIndentation.Hanging) Then Return False

        Return True

    End Function

    '検索した段落リストを返す
    Private Function GetTargetParagraphList(document As WordprocessingDocument, textList As List(Of String), isLike As Boolean) As List(Of Paragraph)
        ' Returns Nothing as soon as one text is not found, so the caller never gets a partial
        ' list.
        Dim paraList = New List(Of Paragraph)
        For Each t As String In textList

            Dim para = document.GetParagraph(t, isLike, False, True)
            If para Is Nothing Then Return Nothing

            paraList.Add(para)

        Next
        Return paraList

    End Function

    ''' <summary>
    ''' Follows the numbering chain: the paragraph's numbering ID selects a NumberingInstance, that
    ''' instance's AbstractNumId selects an AbstractNum, and the paragraph's level reference selects
    ''' the Level inside it. For example, ID 3 with level 1 leads to the instance numbered 3, then
    ''' to its abstract definition, then to the level with index 1. Any missing link, including a
    ''' paragraph with no numbering properties, returns Nothing.
    ''' </summary>
    Private Function GetLevel(document As WordprocessingDocument, paragraph As Paragraph) As Level
        If paragraph Is Nothing Then Return Nothing

        If paragraph.ParagraphProperties Is Nothing Then Return Nothing
        Dim numPro = paragraph.ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault
        If numPro Is Nothing Then Return Nothing

        'Numberingを取得
        Dim numbering = CType(document.NumberingDefinitionsPart.RootElement, Numbering)
        Dim instance = numbering.Elements(Of NumberingInstance).FirstOrDefault(Function(ni) IsSameVal_OpenXmlSimpleType(ni.NumberID, numPro.NumberingId.Val))
        If instance Is Nothing Then Return Nothing

        'abstractNumの取得
        Dim absNumId = instance.AbstractNumId
        If absNumId Is Nothing Then Return Nothing
        Dim absNum = numbering.Elements(Of AbstractNum).FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(an.AbstractNumberId, absNumId.Val))
        If absNum Is Nothing Then Return Nothing

        'Levelの取得
        Dim numRef = numPro.NumberingLevelReference
        If numRef Is Nothing Then Return Nothing

        Return absNum.Elements(Of Level).FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(l.LevelIndex, numPro.NumberingLevelReference.Val))

    End Function

End Class
