' Checks a Word exercise on list numbering by comparing a work document against an answer
' document, using the base class's WorkDocument and AnswerDocument. VerifyInner requires the
' levels of four target paragraphs to match the answer's levels. VerifyInnerMistake instead tests
' for one particular arrangement of numbering instances among the targets and the paragraphs just
' above them, and it also requires four other paragraphs to have matching levels. Both overrides
' find paragraphs through GetTargetParagraphList and compare them through IsSameParagraphLevel,
' which uses GetLevel to follow a paragraph's numbering properties into the document's numbering
' definitions part. The text lists are shared by all instances and are filled on first read.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_6_2
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Backing store for TargetParagraphTextList; it is Shared, so the list is built once and then
    ''' reused by every instance of the class.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private Shared _mistakeParagraphTextList As List(Of String)
    ''' <summary>
    ''' Order matters: VerifyInnerMistake reads items by index and treats items 0 and 1 as one group
    ''' and items 2 and 3 as another.
    ''' </summary>
    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)()
                _targetParagraphTextList.Add("動力成形")
                _targetParagraphTextList.Add("鋳込み成形")
                _targetParagraphTextList.Add("ろくろ挽き")
                _targetParagraphTextList.Add("手びねり")
            End If
            Return _targetParagraphTextList
        End Get
    End Property
    ''' <summary>
    ''' Texts of four further paragraphs that VerifyInnerMistake checks only for a level matching
    ''' the answer's; like the target texts, they are looked up with True as the match flag.
    ''' </summary>
    Private ReadOnly Property MistakeParagraphTextList As List(Of String)
        Get
            If _mistakeParagraphTextList Is Nothing Then
                _mistakeParagraphTextList = New List(Of String)()
                _mistakeParagraphTextList.Add("石膏で作った型に土を入れ、")
                _mistakeParagraphTextList.Add("土を水で溶いた原料を")
                _mistakeParagraphTextList.Add("ろくろとは、回転する盤の上に粘土を置いて")
                _mistakeParagraphTextList.Add("手だけで伸ばして成形する、")
            End If
            Return _mistakeParagraphTextList
        End Get
    End Property
    ''' <summary>
    ''' Passes only when every target paragraph's level agrees with the answer paragraph at the same
    ''' index. GetTargetParagraphList returns either Nothing or exactly one paragraph per text in
    ''' list order, so index i in both lists refers to the same text.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, True)
        Dim answerParagraphList As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, True)

        ' A target text missing from the work document fails the check at once.
        If workParagraphList Is Nothing OrElse workParagraphList.Count <> answerParagraphList.Count Then
            Return False
        End If

        For i = 0 To workParagraphList.Count - 1
            Dim workParagraph As Paragraph = workParagraphList(i)
            Dim answerParagraph As Paragraph = answerParagraphList(i)
            ' Two paragraphs without any resolvable level also count as agreeing here, because
            ' IsSameParagraphLevel returns True when both levels are Nothing.
            If Not IsSameParagraphLevel(workParagraph, answerParagraph) Then
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Returns True only when the work document shows one arrangement: targets 0 and 1 on one
    ''' numbering instance, targets 2 and 3 on another, the paragraphs above each group sharing an
    ''' instance of their own that differs from the group below, and the other paragraphs' levels
    ''' matching the answer. The first failing check returns False.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        '「動力成形」と「鋳込み成形」の段落の先頭番号が間違っていること
        Dim workTargetParagraphIndex1 As Integer = WorkDocument.GetParagraphs().IndexOf(WorkDocument.GetParagraph(TargetParagraphTextList(0), True, False, True))
        Dim answerTargetParagraphIndex1 As Integer = AnswerDocument.GetParagraphs().IndexOf(AnswerDocument.GetParagraph(TargetParagraphTextList(0), True, False, True))
        ' Index minus one selects the preceding paragraph; a target at index 0 gives -1 and yields
        ' Nothing, which IsSameParagraphLevel treats as having no level.
        Dim workAboveParagraph1 As Paragraph = WorkDocument.GetParagraphs().ElementAtOrDefault(workTargetParagraphIndex1 - 1)
        Dim answerAboveParagraph1 As Paragraph = AnswerDocument.GetParagraphs().ElementAtOrDefault(answerTargetParagraphIndex1 - 1)
        If Not IsSameParagraphLevel(workAboveParagraph1, answerAboveParagraph1) Then
            Return False
        End If

        '「ろくろ挽き」と「手びねり」の段落の先頭番号が間違っていること
        Dim workTargetParagraphIndex2 As Integer = WorkDocument.GetParagraphs().IndexOf(WorkDocument.GetParagraph(TargetParagraphTextList(2), True, False, True))
        Dim answerTargetParagraphIndex2 As Integer = AnswerDocument.GetParagraphs().IndexOf(AnswerDocument.GetParagraph(TargetParagraphTextList(2), True, False, True))
        Dim workAboveParagraph2 As Paragraph = WorkDocument.GetParagraphs().ElementAtOrDefault(workTargetParagraphIndex2 - 1)
        Dim answerAboveParagraph2 As Paragraph = AnswerDocument.GetParagraphs().ElementAtOrDefault(answerTargetParagraphIndex2 - 1)
        If Not IsSameParagraphLevel(workAboveParagraph2, answerAboveParagraph2) Then
            Return False
        End If

        '「動力成形」と「ろくろ挽き」、「動力成形」と「手びねり」、「鋳込み成形」と「ろくろ挽き」、「鋳込み成形」と「手びねり」の段落それぞれの先頭番号が異なっていること
        Dim workNumberingProp1 As NumberingProperties = WorkDocument.GetParagraph(TargetParagraphTextList(0), True, False, True).ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault()
        Dim workNumberingProp2 As NumberingProperties = WorkDocument.GetParagraph(TargetParagraphTextList(1), True, False, True).ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault()
        Dim workNumberingProp3 As NumberingProperties = WorkDocument.GetParagraph(TargetParagraphTextList(2), True, False, True).ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault()
        Dim workNumberingProp4 As NumberingProperties = WorkDocument.GetParagraph(TargetParagraphTextList(3), True, False, True).ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault()
        ' Both values come from the work document's paragraphs above items 1 and 3.
        Dim workAboveNumberingProp1 As NumberingProperties = workAboveParagraph1?.ParagraphProperties?.Elements(Of NumberingProperties).FirstOrDefault()
        Dim workAboveNumberingProp2 As NumberingProperties = workAboveParagraph2?.ParagraphProperties?.Elements(Of NumberingProperties).FirstOrDefault()

        ' Targets 0 and 1 must have equal numId values, that is, share one numbering instance.
        If Not IsSameVal_OpenXmlSimpleType(workNumberingProp1.NumberingId.Val, workNumberingProp2.NumberingId.Val, Nothing) Then
            Return False
        End If

        ' Targets 2 and 3 must likewise share one instance.
        If Not IsSameVal_OpenXmlSimpleType(workNumberingProp3.NumberingId.Val, workNumberingProp4.NumberingId.Val, Nothing) Then
            Return False
        End If

        ' The two paragraphs above the item groups must share a numbering instance of their
        ' own, or both be unnumbered.
        If Not IsSameVal_OpenXmlSimpleType(workAboveNumberingProp1?.NumberingId.Val, workAboveNumberingProp2?.NumberingId.Val, Nothing) Then
            Return False
        End If

        ' The two groups must not share an instance; since 0 equals 1 and 2 equals 3 by now,
        ' comparing 0 with 2 covers all four cross pairs.
        If IsSameVal_OpenXmlSimpleType(workNumberingProp1.NumberingId.Val, workNumberingProp3.NumberingId.Val, Nothing) Then
            Return False
        End If

        ' The paragraph above the first group must use a different instance from that group.
        If IsSameVal_OpenXmlSimpleType(workAboveNumberingProp1?.NumberingId.Val, workNumberingProp1.NumberingId.Val, Nothing) Then
            Return False
        End If

        ' The same rule applies to the paragraph above the second group.
        If IsSameVal_OpenXmlSimpleType(workAboveNumberingProp2?.NumberingId.Val, workNumberingProp3.NumberingId.Val, Nothing) Then
            Return False
        End If

        '他の段落が上記の対象段落と同一のレベルであること
        Dim workParagraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, MistakeParagraphTextList, True)
        Dim answerParagraphList As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, MistakeParagraphTextList, True)

        ' A lookup failure in the work document fails the check, as in VerifyInner.
        If workParagraphList Is Nothing OrElse workParagraphList.Count <> answerParagraphList.Count Then
            Return False
        End If

        For i = 0 To workParagraphList.Count - 1
            Dim workParagraph As Paragraph = workParagraphList(i)
            Dim answerParagraph As Paragraph = answerParagraphList(i)
            If Not IsSameParagraphLevel(workParagraph, answerParagraph) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' 段落のレベル設定が同一であること（該当する場合）
    ''' </summary>
    ''' <param name="workParagraph">作業中ドキュメントの段落</param>
    ''' <param name="answerParagraph">正解ドキュメントの段落</param>
    Private Function IsSameParagraphLevel(ByVal workParagraph As Paragraph, ByVal answerParagraph As Paragraph) As Boolean
        Dim workLevel As Level = GetLevel(WorkDocument, workParagraph)
        Dim answerLevel As Level = GetLevel(AnswerDocument, answerParagraph)

        ' A mismatch when exactly one side is numbered, for example when the work paragraph has no
        ' numbering properties and the answer paragraph does.
        If workLevel Is Nothing Xor answerLevel Is Nothing Then
            Return False
        End If

        ' Both sides unnumbered counts as matching, so the remaining comparisons are skipped.
        If workLevel Is Nothing AndAlso answerLevel Is Nothing Then
            Return True
        End If

        If Not IsSameVal_OpenXmlLeafElement(workLevel.LevelText, answerLevel.LevelText) Then
            Return False
        End If

        ' A start value present on one side only is a mismatch; a start value absent on both sides
        ' is accepted.
        If workLevel.StartNumberingValue Is Nothing Xor answerLevel.StartNumberingValue Is Nothing Then
            Return False
        End If

        If workLevel.StartNumberingValue IsNot Nothing AndAlso answerLevel.StartNumberingValue IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workLevel.StartNumberingValue.Val, answerLevel.StartNumberingValue.Val, Nothing) Then
                Return False
            End If
        End If

        ' PreviousParagraphProperties is the paragraph-properties element nested inside the level,
        ' where the level's indentation is stored.
        Dim workPrevPara As PreviousParagraphProperties = workLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault()
        Dim workIndentation As Indentation = workPrevPara.Indentation
        Dim answerPrevPara As PreviousParagraphProperties = answerLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault()
        Dim answerIndentation As Indentation = answerPrevPara.Indentation

        ' A work level without indentation fails outright.
        If workIndentation Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Left, answerIndentation.Left, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Right, answerIndentation.Right, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Hanging, answerIndentation.Hanging, Nothing) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Resolves each text to a paragraph in order and stops at the first text not found, returning
    ''' Nothing instead of a partial list. Whenever the result is not Nothing, callers can rely on
    ''' one paragraph per text. The flag is passed unchanged to GetParagraph.
    ''' </summary>
    Private Function GetTargetParagraphList(ByVal document As WordprocessingDocument, ByVal textList As List(Of String), ByVal isLike As Boolean) As List(Of Paragraph)
        Dim list As New List(Of Paragraph)
        For Each text In textList
            Dim paragraphItem As Paragraph = document.GetParagraph(text, isLike, False, True)
            If paragraphItem Is Nothing Then
                Return Nothing
            End If
            list.Add(paragraphItem)
        Next
        Return list
    End Function
    ''' <summary>
    ''' Follows the chain from the paragraph's numbering properties to the numbering instance, then
    ''' the abstract numbering, then the level, and returns Nothing at the first missing link.
    ''' Example: a paragraph with numId 5 and ilvl 1, where instance 5 points to abstract definition
    ''' 2, yields the level with index 1 in abstract definition 2.
    ''' </summary>
    Private Function GetLevel(ByVal document As WordprocessingDocument, ByVal paragraph As Paragraph) As Level
        ' Only direct paragraph properties are read, so numbering supplied solely through a style
        ' yields Nothing.
        If paragraph Is Nothing OrElse paragraph.ParagraphProperties Is Nothing Then
            Return Nothing
        End If
        '段落に設定されている段落番号に対応する抽象番号定義を取得
        Dim targetNumberingProperties As NumberingProperties = paragraph.ParagraphProperties.Elements(Of NumberingProperties).FirstOrDefault
        If targetNumberingProperties Is Nothing Then
            Return Nothing
        End If
        Dim targetNumbering As Numbering = DirectCast(document.NumberingDefinitionsPart.RootElement, Numbering)
        Dim targetNumberingInstance As NumberingInstance = targetNumbering.Elements(Of NumberingInstance).FirstOrDefault(Function(ni) IsSameVal_OpenXmlSimpleType(ni.NumberID, targetNumberingProperties.NumberingId.Val, Nothing))
        If targetNumberingInstance Is Nothing Then
            Return Nothing
        End If
        Dim targetAbstractNumId As AbstractNumId = targetNumberingInstance.AbstractNumId
        If targetAbstractNumId Is Nothing Then
            Return Nothing
        End If
        Dim targetAbstractNumbering As AbstractNum = targetNumbering.Elements(Of AbstractNum).FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(an.AbstractNumberId, targetAbstractNumId.Val, Nothing))
        If targetAbstractNumbering Is Nothing Then
            Return Nothing
        End If
        '抽象番号定義から段落に適用されている段落番号のレベルについて調べる
        Dim targetLevelRef As NumberingLevelReference = targetNumberingProperties.NumberingLevelReference
        If targetLevelRef Is Nothing Then
            Return Nothing
        End If
        ' Matched by LevelIndex against the ilvl value; the result is Nothing when the abstract
        ' definition has no level with that index.
        Return targetAbstractNumbering.Elements(Of Level).FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(l.LevelIndex, targetNumberingProperties.NumberingLevelReference.Val, Nothing))
    End Function
End Class
