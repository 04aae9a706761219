' Checks a Word exercise in which four target paragraphs must be numbered like the answer document
' yet kept apart from the numbering of two other paragraphs. VerifyInner uses
' GetTargetParagraphList to find the targets in both documents and the two other paragraphs in the
' work document. It rejects any target that shares a numbering instance with either of those two.
' It then resolves each target's level with GetLevel and compares the number format, level text
' and indentation with the answer's level. The helpers work as in the other verifier: lookups stop
' at the first missing text, and level resolution returns Nothing on any missing link.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier2_6_3
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Shared backing fields, filled on first property read and reused by every instance.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private Shared _beforeParagraphTextList As List(Of String)
    ''' <summary>
    ''' Texts of the four target paragraphs, looked up with False as the match flag.
    ''' </summary>
    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)()
                _targetParagraphTextList.Add("陶器")
                _targetParagraphTextList.Add("炻器")
                _targetParagraphTextList.Add("磁器")
                _targetParagraphTextList.Add("半磁器")
            End If
            Return _targetParagraphTextList
        End Get
    End Property

    ''' <summary>
    ''' Texts of two paragraphs whose numbering instance the targets must not share.
    ''' </summary>
    Private ReadOnly Property BeforeParagraphTextList As List(Of String)
        Get
            If _beforeParagraphTextList Is Nothing Then
                _beforeParagraphTextList = New List(Of String)()
                _beforeParagraphTextList.Add("工業的な手法")
                _beforeParagraphTextList.Add("手作りの手法")
            End If
            Return _beforeParagraphTextList
        End Get
    End Property
    ''' <summary>
    ''' Returns True only when every target passes both the separation test and the level
    ''' comparison; the first failure returns False.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, False)
        Dim answerParagraphList As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, False)

        ' A target text missing from the work document ends the check.
        If workParagraphList Is Nothing OrElse workParagraphList.Count <> answerParagraphList.Count Then
            Return False
        End If

        Dim workParagraph As Paragraph
        Dim answerParagraph As Paragraph
        Dim workLevel As Level
        Dim answerLevel As Level
        Dim workPrevPara As PreviousParagraphProperties
        Dim workIndentation As Indentation
        Dim answerPrevPara As PreviousParagraphProperties
        Dim answerIndentation As Indentation
        Dim workBeforeParagraphList As List(Of Paragraph)
        ' Only the work document is searched for the texts of BeforeParagraphTextList.
        workBeforeParagraphList = GetTargetParagraphList(WorkDocument, BeforeParagraphTextList, False)
        If workBeforeParagraphList Is Nothing Then
            Return False
        End If

        For i = 0 To workParagraphList.Count - 1
            workParagraph = workParagraphList(i)
            answerParagraph = answerParagraphList(i)

            ' Each target is compared with both other paragraphs, so a target on the same
            ' numbering instance as either one fails. Both values are read through
            ' null-conditional operators, so a paragraph without properties or numbering
            ' contributes Nothing to the comparison.
            For Each workBeforeParagraph In workBeforeParagraphList
                Dim workNumberingProp As NumberingProperties = workParagraph.ParagraphProperties?.Elements(Of NumberingProperties).FirstOrDefault()
                Dim workBeforeNumberingProp As NumberingProperties = workBeforeParagraph.ParagraphProperties?.Elements(Of NumberingProperties).FirstOrDefault()
                If IsSameVal_OpenXmlSimpleType(workNumberingProp?.NumberingId.Val, workBeforeNumberingProp?.NumberingId.Val, Nothing) Then
                    Return False
                End If
            Next

            workLevel = GetLevel(WorkDocument, workParagraph)
            answerLevel = GetLevel(AnswerDocument, answerParagraph)
            ' Only the work side must resolve a level; an unnumbered work target fails here.
            If workLevel Is Nothing Then
                Return False
            End If

            ' Unlike IsSameParagraphLevel in the other verifier, this comparison checks the number
            ' format and ignores the start value.
            If Not IsSameVal_OpenXmlLeafElement(workLevel.NumberingFormat, answerLevel.NumberingFormat) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(workLevel.LevelText, answerLevel.LevelText) Then
                Return False
            End If

            ' Indentation is taken from the paragraph properties nested in each level and compared
            ' field by field below.
            workPrevPara = workLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault()
            workIndentation = workPrevPara.Indentation
            answerPrevPara = answerLevel.Descendants(Of PreviousParagraphProperties).FirstOrDefault()
            answerIndentation = answerPrevPara.Indentation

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

        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing as soon as one text is missing, and otherwise one paragraph per text in list
    ''' order, which keeps index i aligned between the work and answer lists.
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
    ''' Resolves the level a paragraph uses: numId selects a numbering instance, its abstractNumId
    ''' selects an abstract definition, and ilvl selects the level inside it. Any missing step
    ''' returns Nothing.
    ''' </summary>
    Private Function GetLevel(ByVal document As WordprocessingDocument, ByVal paragraph As Paragraph) As Level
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
        ' Example: ilvl 0 returns the first level with LevelIndex 0 in the abstract definition; if
        ' no level has that index, the result is Nothing.
        Return targetAbstractNumbering.Elements(Of Level).FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(l.LevelIndex, targetNumberingProperties.NumberingLevelReference.Val, Nothing))
    End Function
End Class
