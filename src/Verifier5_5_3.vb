' Grades whether ten listed paragraphs carry the same list numbering level in the work document as
' in the answer document. VerifyInner locates each text in both documents and compares the found
' paragraphs pairwise through IsSameParagraphLevel. That function resolves each paragraph to its
' numbering Level via GetLevel. GetLevel follows the paragraph's numbering id through the
' numbering instance to the abstract numbering definition. IsSameParagraphLevel then compares
' level text, start value and indentation.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core


Public Class Verifier5_5_3
    Inherits AbstractWordprocessingDocumentVerifier

#Region "定数、フィールド"

    ''' <summary>
    ''' Shared by all instances; the property below fills it on first read and returns the same list
    ''' afterwards.
    ''' </summary>
    Private Shared _targetParagraphTextList As List(Of String)

    Private ReadOnly Property TargetParagraphTextList As List(Of String)
        Get
            If _targetParagraphTextList Is Nothing Then
                _targetParagraphTextList = New List(Of String)
                _targetParagraphTextList.Add("1月～４月")
                _targetParagraphTextList.Add("肥料や害虫を防ぐための薬を散布します。")
                _targetParagraphTextList.Add("新しい苗木を植える農家さんもいます。")
                _targetParagraphTextList.Add("５月～6月")
                _targetParagraphTextList.Add("お茶を収穫します。")
                _targetParagraphTextList.Add("5月に出荷されたお茶は一番茶、６月に出荷されたお茶は二番茶になります。")
                _targetParagraphTextList.Add("７月～１２月")
                ' This entry repeats the second one, so its search runs twice and whatever it
                ' returns is added twice to each list, at the same positions for work and answer.
                _targetParagraphTextList.Add("肥料や害虫を防ぐための薬を散布します。")
                _targetParagraphTextList.Add("土壌改良をする場合もあります。")
                _targetParagraphTextList.Add("寒い夜には、高い位置に設置したファンが回る地域もあります。")
            End If
            Return _targetParagraphTextList
        End Get
    End Property

#End Region

#Region "VerifyInner"

    Protected Overrides Function VerifyInner() As Boolean

        'TargetParagraphTextListに設定された段落を抽出する。
        Dim workParagraphList As List(Of Paragraph) = GetTargetParagraphList(WorkDocument, TargetParagraphTextList, True)
        ' Both documents are searched with the same list, so found paragraphs appear in list order
        ' in each result.
        Dim answerParagraphList As List(Of Paragraph) = GetTargetParagraphList(AnswerDocument, TargetParagraphTextList, True)

        ' Texts that are not found are dropped rather than kept as placeholders. For example, nine
        ' texts found in the work file against ten in the answer returns False.
        If workParagraphList.Count <> answerParagraphList.Count Then Return False

        ' Pairs are matched by position in the two lists.
        For i As Integer = 0 To workParagraphList.Count - 1
            Dim workParagraph As Paragraph = workParagraphList(i)
            Dim answerParagraph As Paragraph = answerParagraphList(i)
            If Not IsSameParagraphLevel(workParagraph, answerParagraph) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' 設定されたParagraphが同じレベルかどうか返す関数
    ''' </summary>
    ''' <param name="workParagraph"></param>
    ''' <param name="answerParagraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsSameParagraphLevel(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean

        Dim workLevel As Level = GetLevel(WorkDocument, workParagraph)
        Dim answerLevel As Level = GetLevel(AnswerDocument, answerParagraph)

        ' A level on only one side means one paragraph is numbered and the other is not. No level
        ' on either side counts as a match because nothing is left to compare.
        If (workLevel Is Nothing) Xor (answerLevel Is Nothing) Then Return False
        If workLevel Is Nothing AndAlso answerLevel Is Nothing Then Return True

        'LevelText
        If Not IsSameVal_OpenXmlLeafElement(workLevel.LevelText, answerLevel.LevelText) Then Return False

        'StartNumbering
        If (workLevel.StartNumberingValue Is Nothing) Xor (answerLevel.StartNumberingValue Is Nothing) Then Return False
        If workLevel.StartNumberingValue IsNot Nothing AndAlso answerLevel.StartNumberingValue IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workLevel.StartNumberingValue.Val, answerLevel.StartNumberingValue.Val, Nothing) Then Return False
        End If

        'IndentationPosition
        Dim workPreviousParagraphProperties As PreviousParagraphProperties = workLevel.Descendants(Of PreviousParagraphProperties)().FirstOrDefault()
        Dim workIndentation As Indentation = workPreviousParagraphProperties.Indentation
        Dim answerPreviousParagraphProperties As PreviousParagraphProperties = answerLevel.Descendants(Of PreviousParagraphProperties)().FirstOrDefault()
        Dim answerIndentation As Indentation = answerPreviousParagraphProperties.Indentation
        If workIndentation Is Nothing Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Left, answerIndentation.Left, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Right, answerIndentation.Right, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workIndentation.Hanging, answerIndentation.Hanging, Nothing) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Paragraphリストを返す関数
    ''' </summary>
    ''' <param name="document">ドキュメント</param>
    ''' <param name="textList">検索する文字列のリスト</param>
    ''' <param name="isLike">部分一致かどうか</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTargetParagraphList(document As WordprocessingDocument, textList As List(Of String), isLike As Boolean) As List(Of Paragraph)

        Dim outputParagraphList As New List(Of Paragraph)
        For Each targetParagraphText As String In textList
            ' isLike is passed through to GetParagraph unchanged, and VerifyInner passes True.
            ' Each text yields at most one paragraph.
            Dim targetParagraph As Paragraph = document.GetParagraph(targetParagraphText, isLike, False, True)
            ' A missing text adds nothing, so the returned list can be shorter than textList.
            If targetParagraph Is Nothing Then
                Continue For
            Else
                outputParagraphList.Add(targetParagraph)
            End If
        Next

        Return outputParagraphList

    End Function

    ''' <summary>
    ''' 引数で設定されたParagraphのF1ダイアログボックスのリストレベルに表示されているレベルを設定したLevelオブジェクトを返す関数
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="paragraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLevel(document As WordprocessingDocument, paragraph As Paragraph) As Level
        ' Each link of the numbering chain is checked in turn: paragraph numbering properties,
        ' numbering instance, abstract numbering id, abstract numbering and level reference. Any
        ' missing link returns Nothing, which IsSameParagraphLevel reads as no list level.
        If paragraph Is Nothing Then Return Nothing

        'ParagraphからNumberingPropertiesを作成する。
        If paragraph.ParagraphProperties Is Nothing Then Return Nothing
        Dim numberingProperties As NumberingProperties = paragraph.ParagraphProperties.Elements(Of NumberingProperties)().FirstOrDefault()
        If numberingProperties Is Nothing Then Return Nothing

        '設定されたNumberingPropertiesを使用してAbstractNumIdを取得する。
        Dim numbering As Numbering = DirectCast(document.NumberingDefinitionsPart.RootElement, Numbering)
        Dim numberingInstance As NumberingInstance = numbering.Elements(Of NumberingInstance)() _
            .FirstOrDefault(Function(ni) IsSameVal_OpenXmlSimpleType(ni.NumberID, numberingProperties.NumberingId.Val, Nothing))
        If numberingInstance Is Nothing Then Return Nothing
        Dim abstractNumId As AbstractNumId = numberingInstance.AbstractNumId
        If abstractNumId Is Nothing Then Return Nothing

        'AbstractNumIdとNumberingLevelReferenceを使用してLevelオブジェクトを返す。
        Dim abstractNum As AbstractNum = numbering.Elements(Of AbstractNum)() _
            .FirstOrDefault(Function(an) IsSameVal_OpenXmlSimpleType(an.AbstractNumberId, abstractNumId.Val, Nothing))
        If abstractNum Is Nothing Then Return Nothing
        Dim numberingLevelReference As NumberingLevelReference = numberingProperties.NumberingLevelReference
        If numberingLevelReference Is Nothing Then Return Nothing

        ' The level reference picks a Level by index. For example, a reference value of 1 selects
        ' the Level whose index is 1, and an index absent from the abstract numbering yields
        ' Nothing.
        Return abstractNum.Elements(Of Level)() _
            .FirstOrDefault(Function(l) IsSameVal_OpenXmlSimpleType(l.LevelIndex, numberingProperties.NumberingLevelReference.Val, Nothing))

    End Function

#End Region

End Class
