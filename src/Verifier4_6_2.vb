' Checks that five list paragraphs in the work document use the same numbering level settings as
' the matching paragraphs in the answer document. GetTargetParagraphList finds one paragraph per
' text in list order. GetLevel resolves a paragraph's numbering through its numbering properties,
' the numbering instance and the abstract numbering definition down to one Level.
' IsSameParagraphLevel compares the level text, the start value and three indentation values. The
' text list is a Shared field filled once, so every instance reads the same list.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_2
    Inherits Zalrovan.Mos.Mos2016.Core.AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Built lazily on the first read of TargetParagraphTextList and then reused by every instance
    ''' of the class.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("ラフティング")
                _targetParagraphTextList.Add("山登り（トレッキング）")
                _targetParagraphTextList.Add("パラグライダー")
                _targetParagraphTextList.Add("熱気球")
                _targetParagraphTextList.Add("マウンテンバイク")
            End If
            Return _targetParagraphTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        ' Both lists follow the order of TargetParagraphTextList, so index i in each list refers
        ' to the same item text.
        Dim work_paragraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, True)
        Dim answer_paragraphList As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, True)

        ' Nothing means at least one of the five texts was not found in the work document.
        If work_paragraphList Is Nothing Then
            Return False
        End If

        If work_paragraphList.Count <> answer_paragraphList.Count Then
            Return False
        End If

        For i As Integer = 0 To work_paragraphList.Count - 1
            Dim workParagraph As Paragraph = work_paragraphList(i)
            Dim answerParagraph As Paragraph = answer_paragraphList(i)

            ' The first pair whose levels differ ends the check with False.
            If IsSameParagraphLevel(workParagraph, answerParagraph) = False Then
                Return False
            End If
        Next

        Return True

    End Function

    Private Function IsSameParagraphLevel(ByVal workParagraph As Paragraph, ByVal answerParagraph As Paragraph) As Boolean

        Dim workLevel As Level = GetLevel(WorkDocument, workParagraph)
        Dim answerLevel As Level = GetLevel(AnswerDocument, answerParagraph)

        ' A paragraph numbered in one document but not in the other fails; two unnumbered
        ' paragraphs count as the same level.
        If workLevel Is Nothing Xor answerLevel Is Nothing Then
            Return False
        ElseIf workLevel Is Nothing AndAlso answerLevel Is Nothing Then
            Return True
        End If

        If IsSameVal_OpenXmlLeafElement(workLevel.LevelText, answerLevel.LevelText) = False Then Return False

        ' The start value follows the same rule: absent in both passes, present in only one fails,
        ' and present in both requires equal values.
        If workLevel.StartNumberingValue Is Nothing Xor answerLevel.StartNumberingValue Is Nothing Then
            Return False
        ElseIf workLevel.StartNumberingValue IsNot Nothing AndAlso answerLevel.StartNumberingValue IsNot Nothing Then
            If IsSameVal_OpenXmlSimpleType(workLevel.StartNumberingValue.Val, answerLevel.StartNumberingValue.Val, Nothing) = False Then
                Return False
            End If
        End If

        ' The indentation comes from the level's own paragraph properties, not from the
        ' paragraph's direct formatting.
        Dim workInd As Indentation = workLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault.Indentation
        Dim answerInd As Indentation = answerLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault.Indentation

        ' A work level without indentation fails.
        If workInd Is Nothing Then
            Return False
        End If

        ' Only the left, right and hanging values are compared; first-line indentation is not
        ' checked.
        If IsSameVal_OpenXmlSimpleType(workInd.Left, answerInd.Left, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workInd.Right, answerInd.Right, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(workInd.Hanging, answerInd.Hanging, Nothing) = False Then
            Return False
        End If

        Return True

    End Function

    Private Function GetTargetParagraphList(ByVal document As WordprocessingDocument, ByVal textList As List(Of String), ByVal isLike As Boolean) As List(Of Paragraph)
        Dim result As New List(Of Paragraph)
        For Each text As String In textList
            Dim paragraph As Paragraph = document.GetParagraph(text, isLike, False, True)
            ' One missing text makes the whole result Nothing rather than a shorter list, so later
            ' index pairing never shifts.
            If paragraph Is Nothing Then
                Return Nothing
            Else
                result.Add(paragraph)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' 指定された段落に割り当てられるレベルを返します.
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="paragraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLevel(ByVal document As WordprocessingDocument, ByVal paragraph As Paragraph) As DocumentFormat.OpenXml.Wordprocessing.Level
        ' Each missing link in the chain below returns Nothing, which the caller treats as an
        ' unnumbered paragraph.
        If paragraph Is Nothing Then
            Return Nothing
        End If

        If paragraph.ParagraphProperties Is Nothing Then
            Return Nothing
        End If

        Dim numProp As NumberingProperties = paragraph.ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault
        If numProp Is Nothing Then
            Return Nothing
        End If

        Dim numbering As Numbering = document.NumberingDefinitionsPart.RootElement

        ' Finds the numbering instance whose numId equals the paragraph's numId.
        Dim numinst As NumberingInstance = numbering.Elements(Of NumberingInstance).FirstOrDefault(Function(ni) IsSameVal_OpenXmlSimpleType(ni.NumberID, numProp.NumberingId.Val, Nothing))
        If numinst Is Nothing Then
            Return Nothing
        End If

        Dim absnumId As DocumentFormat.OpenXml.Wordprocessing.AbstractNumId = numinst.AbstractNumId
        If absnumId Is Nothing Then
            Return Nothing
        End If

        ' Finds the abstract definition named by that instance, matching on abstractNumId.
        Dim absNum As AbstractNum = numbering.Elements(Of AbstractNum).FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(an.AbstractNumberId, absnumId.Val, Nothing))
        If absNum Is Nothing Then
            Return Nothing
        End If

        Dim lvlref As NumberingLevelReference = numProp.NumberingLevelReference
        If lvlref Is Nothing Then
            Return Nothing
        End If

        ' Picks the level whose ilvl equals the paragraph's level reference. For example, numId 3
        ' with ilvl 1 leads to the instance with numId 3, then to its abstract definition, say 0,
        ' and then to level 1 in it. Level overrides inside the instance are not consulted.
        Dim lvl As DocumentFormat.OpenXml.Wordprocessing.Level = absNum.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Level).FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(l.LevelIndex, numProp.NumberingLevelReference.Val, Nothing))

        If lvl Is Nothing Then
            Return Nothing
        End If

        Return lvl

    End Function

End Class
