' Checks the list numbering of specific paragraphs, located by text fragments, in a work document
' against an answer document. Both check methods build paired paragraph lists in the same order
' from a text list. GetLevel then resolves each paragraph to its numbering Level through the
' numbering definitions, and the methods compare the level text. VerifyInner also compares the
' left, right and hanging indentation for its three target paragraphs. VerifyInnerMistake covers a
' second set of paragraphs, where being unnumbered in both documents is accepted. Both text lists
' live in Shared fields that are filled on first read and reused by every instance.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_4

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Shared backing list, created on the first property read and reused afterwards.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)
    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("食事の時間")
                _targetParagraphTextList.Add("アルコールは控えめに")
                _targetParagraphTextList.Add("適度な運動")
            End If
            Return _targetParagraphTextList
        End Get
    End Property

    ''' <summary>
    ''' Paragraphs checked by VerifyInnerMistake, which compares only the level text and accepts
    ''' both sides being unnumbered.
    ''' </summary>
    Private Shared _mistakeParagraphTextList As List(Of String)
    Private ReadOnly Property MistakeParagraphTextList As List(Of String)
        Get
            If _mistakeParagraphTextList Is Nothing Then
                _mistakeParagraphTextList = New List(Of String)
                _mistakeParagraphTextList.Add("その他こころがけたいこと")
                _mistakeParagraphTextList.Add("栄養面と合わせて、普段の生活面でも")
                _mistakeParagraphTextList.Add("栄養素のバランスがとれていても、朝食を抜いたり")
                _mistakeParagraphTextList.Add("お酒はカロリーも高いうえに、カルシウム")
                _mistakeParagraphTextList.Add("健康な生活を送るために、食事とともに心がけたいのが")
            End If

            Return _mistakeParagraphTextList
        End Get
    End Property

    Protected Overloads Overrides Function VerifyInner() As Boolean
        Dim wtargets = Me.GetTargetParagraphList(Me.WorkDocument, Me.TargetParagraphTextList, True)
        Dim atargets = Me.GetTargetParagraphList(Me.AnswerDocument, Me.TargetParagraphTextList, True)
        If wtargets Is Nothing Then
            Return False
        End If
        ' Lists are compared index by index below, so their lengths must agree.
        If wtargets.Count <> atargets.Count Then
            Return False
        End If

        For index = 0 To wtargets.Count - 1
            Dim wTarget = wtargets(index)
            Dim aTarget = atargets(index)
            ' Resolves each paragraph to the numbering Level it uses. A work paragraph without
            ' numbering gives Nothing and fails the check.
            Dim wLevel = Me.GetLevel(Me.WorkDocument, wTarget)
            Dim aLevel = Me.GetLevel(Me.AnswerDocument, aTarget)
            If wLevel Is Nothing Then
                Return False
            End If
            ' LevelText holds the level's number or bullet format string, so a different list
            ' style fails here.
            If Not Me.IsSameVal_OpenXmlLeafElement(wLevel.LevelText, aLevel.LevelText) Then
                Return False
            End If

            ' Indentation is read from the paragraph properties stored inside the Level, not from
            ' the paragraph itself.
            Dim wPrevPPr = wLevel.Descendants(Of PreviousParagraphProperties)().FirstOrDefault
            Dim wIndentation = wPrevPPr.Indentation
            Dim aPrevPPr = aLevel.Descendants(Of PreviousParagraphProperties)().FirstOrDefault
            Dim aIndentation = aPrevPPr.Indentation
            If wIndentation Is Nothing Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(wIndentation.Left, aIndentation.Left, Nothing) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(wIndentation.Right, aIndentation.Right, Nothing) Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(wIndentation.Hanging, aIndentation.Hanging, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overloads Overrides Function VerifyInnerMistake() As Boolean
        Dim wtargets = Me.GetTargetParagraphList(Me.WorkDocument, Me.MistakeParagraphTextList, True)
        Dim atargets = Me.GetTargetParagraphList(Me.AnswerDocument, Me.MistakeParagraphTextList, True)
        If wtargets Is Nothing Then
            Return False
        End If
        If wtargets.Count <> atargets.Count Then
            Return False
        End If

        For index = 0 To wtargets.Count - 1
            Dim wTarget = wtargets(index)
            Dim aTarget = atargets(index)
            Dim wLevel = Me.GetLevel(Me.WorkDocument, wTarget)
            Dim aLevel = Me.GetLevel(Me.AnswerDocument, aTarget)
            ' Fails when exactly one side is numbered; when neither is, the pair is skipped.
            If wLevel Is Nothing Xor aLevel Is Nothing Then
                Return False
            End If
            If wLevel Is Nothing AndAlso aLevel Is Nothing Then
                Continue For
            End If

            If Not Me.IsSameVal_OpenXmlLeafElement(wLevel.LevelText, aLevel.LevelText) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Finds one paragraph per text, in list order, so index i refers to the same text in both
    ''' documents. Any missing paragraph makes the whole result Nothing.
    ''' </summary>
    Private Function GetTargetParagraphList(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, ByVal textList As List(Of String), ByVal isLike As Boolean) As List(Of Paragraph)
        Dim targets As New List(Of Paragraph)
        For Each targetText In textList
            Dim target = document.GetParagraph(targetText, isLike, False, True)
            If target Is Nothing Then
                Return Nothing
            End If

            targets.Add(target)
        Next

        Return targets
    End Function

    ''' <summary>
    ''' Follows the numbering chain: the paragraph's numbering properties give a numbering ID and
    ''' level index. The numbering instance with that ID names an abstract numbering, and that
    ''' abstract numbering's level with the matching index is returned. For example, ID 3 and level
    ''' 1 lead to instance 3. If that instance names abstract 0, the result is level 1 of abstract
    ''' 0. Any missing link returns Nothing.
    ''' </summary>
    Private Function GetLevel(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, ByVal targetParagraph As Paragraph) As Level
        If targetParagraph Is Nothing Then
            Return Nothing
        End If

        If targetParagraph.ParagraphProperties Is Nothing Then
            Return Nothing
        End If

        Dim numberingProperty = targetParagraph.ParagraphProperties.Elements(Of NumberingProperties)().FirstOrDefault
        If numberingProperty Is Nothing Then
            Return Nothing
        End If

        Dim numberingRoot = CType(document.NumberingDefinitionsPart.RootElement, Numbering)
        Dim numberingInstance = numberingRoot.Elements(Of NumberingInstance)().FirstOrDefault(Function(ni) Me.IsSameVal_OpenXmlSimpleType(ni.NumberID, numberingProperty.NumberingId.Val, Nothing))
        If numberingInstance Is Nothing Then
            Return Nothing
        End If

        Dim abstractNumIdElement = numberingInstance.AbstractNumId
        If abstractNumIdElement Is Nothing Then
            Return Nothing
        End If

        Dim abstractNum = numberingRoot.Elements(Of AbstractNum)().FirstOrDefault(Function(an) Me.IsSameVal_OpenXmlSimpleType(an.AbstractNumberId, abstractNumIdElement.Val, Nothing))
        If abstractNum Is Nothing Then
            Return Nothing
        End If

        Dim numberingLevelReference = numberingProperty.NumberingLevelReference
        If numberingLevelReference Is Nothing Then
            Return Nothing
        End If

        ' The level reference was null-checked above, so reading its Val here cannot hit a missing
        ' element.
        Return abstractNum.Elements(Of Level)().FirstOrDefault(Function(l) Me.IsSameVal_OpenXmlSimpleType(l.LevelIndex, numberingProperty.NumberingLevelReference.Val, Nothing))
    End Function

End Class
