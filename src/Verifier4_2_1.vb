' Checks that the work document's paragraphs named in TargetParagraphTextList form a list that
' matches the answer document's and that does not continue the list used by the paragraphs in
' BeforeParagraphTextList. VerifyInner collects the matching paragraphs from both documents with
' GetTargetParagraphList and pairs them by position. For each pair, GetLevel walks the numbering
' part from the paragraph's numbering properties to the list level. The number format, level text
' and left, right and hanging indentation of the two levels are then compared, and the first
' difference fails.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Runtime.CompilerServices
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Shared, so the list is cached across all instances; it is filled on the first read of
    ''' TargetParagraphTextList and is not changed afterwards.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)

    Private ReadOnly Property TargetParagraphTextList() As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("ほつれ止め")
                _targetParagraphTextList.Add("棒針キャップ")
                _targetParagraphTextList.Add("段数リング")
                _targetParagraphTextList.Add("段数マーカー")
                _targetParagraphTextList.Add("目数段数カウンター")
            End If
            Return _targetParagraphTextList
        End Get
    End Property

    Private Shared _beforeParagraphTextList As List(Of String)

    Private ReadOnly Property BeforeParagraphTextList() As List(Of String)
        Get
            If _beforeParagraphTextList Is Nothing Then
                _beforeParagraphTextList = New List(Of String)
                _beforeParagraphTextList.Add("12～14玉（1玉40g巻の場合）")
                _beforeParagraphTextList.Add("9号2本、12号2本")
                _beforeParagraphTextList.Add("10号／0号（作り目や肩はぎなどに使用）")
                _beforeParagraphTextList.Add("輪針" & vbTab & "9号（40cm）（えりのゴム編みに使用）")
                _beforeParagraphTextList.Add("とじ針、まち針")
                _beforeParagraphTextList.Add("はさみ、メジャー")
            End If
            Return _beforeParagraphTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        ' Both lists follow the order of TargetParagraphTextList with texts that are not found
        ' dropped, so index i pairs the same item in each document only when the same texts were
        ' found in both.
        Dim workParagraphList As List(Of Paragraph) = GetTargetParagraphList(Me.WorkDocument, Me.TargetParagraphTextList, True)
        Dim answerParagraphList As List(Of Paragraph) = GetTargetParagraphList(Me.AnswerDocument, Me.TargetParagraphTextList, True)

        ' A differing count means the work document has missing or extra target paragraphs, so no
        ' pairwise comparison is attempted.
        If workParagraphList.Count <> answerParagraphList.Count Then
            Return False
        End If

        Dim workBeforeParagraphList As List(Of Paragraph) = GetTargetParagraphList(Me.WorkDocument, Me.BeforeParagraphTextList, True)

        For i As Integer = 0 To workParagraphList.Count - 1

            Dim pW As Paragraph = workParagraphList(i)
            Dim pA As Paragraph = answerParagraphList(i)

            ' 前の行と同じ番号リストではない
            For Each beforeParagraph As Paragraph In workBeforeParagraphList
                Dim numPrW As NumberingProperties = pW.ParagraphProperties?.Elements(Of NumberingProperties)().FirstOrDefault()
                Dim beforeNumPr As NumberingProperties = beforeParagraph.ParagraphProperties?.Elements(Of NumberingProperties)().FirstOrDefault()

                ' If the target shares its numbering ID with any one preceding paragraph, it
                ' continues that paragraph's list, so verification fails.
                If IsSameVal_OpenXmlSimpleType(numPrW?.NumberingId.Val, beforeNumPr?.NumberingId.Val, Nothing) Then
                    Return False
                End If
            Next

            ' レベルが同じ
            Dim levelW As Level = GetLevel(Me.WorkDocument, pW)
            Dim levelA As Level = GetLevel(Me.AnswerDocument, pA)
            ' Only the work level is tested for Nothing; a work paragraph that is not in a list,
            ' or whose numbering chain is broken, fails here.
            If levelW Is Nothing Then
                Return False
            End If

            ' NumberingFormat
            If Not IsSameVal_OpenXmlLeafElement(levelW.NumberingFormat, levelA.NumberingFormat) Then
                Return False
            End If

            ' 文字列
            If Not IsSameVal_OpenXmlLeafElement(levelW.LevelText, levelA.LevelText) Then
                Return False
            End If

            ' 段落前書式
            Dim pppW As PreviousParagraphProperties = levelW.Descendants(Of PreviousParagraphProperties)().FirstOrDefault()
            Dim indentationW As Indentation = pppW.Indentation

            Dim pppA As PreviousParagraphProperties = levelA.Descendants(Of PreviousParagraphProperties)().FirstOrDefault()
            Dim indentationA As Indentation = pppA.Indentation

            If indentationW Is Nothing Then
                Return False
            End If

            ' 左インデント量
            If Not IsSameVal_OpenXmlSimpleType(indentationW.Left, indentationA.Left, Nothing) Then
                Return False
            End If

            ' 右インデント量
            If Not IsSameVal_OpenXmlSimpleType(indentationW.Right, indentationA.Right, Nothing) Then
                Return False
            End If

            ' ぶら下げインデント量
            If Not IsSameVal_OpenXmlSimpleType(indentationW.Hanging, indentationA.Hanging, Nothing) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Looks up one paragraph per text through the document's GetParagraph, passing isLike on, and
    ''' keeps the results in textList order; texts with no paragraph are skipped rather than stored
    ''' as Nothing, so the result can be shorter than textList.
    ''' </summary>
    Private Function GetTargetParagraphList(document As WordprocessingDocument, textList As List(Of String), isLike As Boolean) As List(Of Paragraph)

        Dim paragraphList As New List(Of Paragraph)

        For Each paragraphText As String In textList

            Dim p As Paragraph = document.GetParagraph(paragraphText, isLike, False, True)

            If p Is Nothing Then
                Continue For
            End If

            paragraphList.Add(p)

        Next

        Return paragraphList

    End Function

    ''' <summary>
    ''' Resolves the list Level for a paragraph and returns Nothing at any missing link. For
    ''' example, numId 3 finds the num whose NumberID is 3, its abstractNumId 1 selects the abstract
    ''' definition with AbstractNumberId 1, and an ilvl of 0 returns that definition's level with
    ''' LevelIndex 0.
    ''' </summary>
    Private Function GetLevel(document As WordprocessingDocument, paragraph As Paragraph) As Level

        If paragraph Is Nothing Then
            Return Nothing
        End If

        If paragraph.ParagraphProperties Is Nothing Then
            Return Nothing
        End If

        Dim numberingProperties As NumberingProperties = paragraph.ParagraphProperties.Elements(Of NumberingProperties)().FirstOrDefault()
        If numberingProperties Is Nothing Then
            Return Nothing
        End If

        Dim numbering As Numbering = DirectCast(document.NumberingDefinitionsPart.RootElement, Numbering)
        Dim numberingInstance As NumberingInstance = numbering.Elements(Of NumberingInstance)().FirstOrDefault(Function(inst) IsSameVal_OpenXmlSimpleType(inst.NumberID, numberingProperties.NumberingId.Val, Nothing))
        If numberingInstance Is Nothing Then
            Return Nothing
        End If

        ' リスト名を取得
        Dim abstractNumID As AbstractNumId = numberingInstance.AbstractNumId
        If abstractNumID Is Nothing Then
            Return Nothing
        End If

        Dim abstractNum As AbstractNum = numbering.Elements(Of AbstractNum).FirstOrDefault(Function(n) IsSameVal_OpenXmlSimpleType(n.AbstractNumberId, abstractNumID.Val, Nothing))
        If abstractNum Is Nothing Then
            Return Nothing
        End If

        Dim numberingLevelReference As NumberingLevelReference = numberingProperties.NumberingLevelReference
        If numberingLevelReference Is Nothing Then
            Return Nothing
        End If

        Return abstractNum.Elements(Of Level).FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(l.LevelIndex, numberingProperties.NumberingLevelReference.Val, Nothing))

    End Function

End Class
