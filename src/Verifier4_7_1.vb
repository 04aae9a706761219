' Grades a table-of-contents task by comparing its entries in the work document with those in the
' answer document. VerifyInner starts two paragraphs below the paragraph holding MokujiText and
' requires that paragraph to sit in a block content control that is the body's second element. It
' then gathers the run of entries with GetMokujiParagraphs and pairs work and answer entries by
' position. Each pair is checked for paragraph-mark formatting, tab stops through IsSameTabs, and
' hyperlink text, and the first mismatch returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier4_7_1
	Inherits AbstractWordprocessingDocumentVerifier

    Private Const MokujiText As String = "内容"

    ''' <summary>
    ''' 内部のメソッドにおいて、各設問の評価を行います.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean

        ' The two NextSibling steps skip the paragraph found by text and the one right after it,
        ' so the first entry is expected two paragraphs below; the null-conditional chain gives
        ' Nothing if any step finds no paragraph.
        Dim workMokujiParagraph As Paragraph = WorkDocument.GetParagraph(MokujiText, False, False, False)?.NextSibling(Of Paragraph)()?.NextSibling(Of Paragraph)()
        Dim answerMokujiParagraph As Paragraph = AnswerDocument.GetParagraph(MokujiText, False, False, False).NextSibling(Of Paragraph)().NextSibling(Of Paragraph)()

        If workMokujiParagraph Is Nothing Then

            Return False

        ElseIf WorkDocument.Body.Elements().IndexOf(workMokujiParagraph.Ancestors(Of SdtBlock)().FirstOrDefault()) <> 1 Then

            ' Reached when the entry's nearest enclosing SdtBlock is not the body's element at
            ' index 1.
            Return False

        End If

        Dim workMokujiList As IEnumerable(Of Paragraph) = GetMokujiParagraphs(workMokujiParagraph)
        Dim answerMokujiList As IEnumerable(Of Paragraph) = GetMokujiParagraphs(answerMokujiParagraph)

        ' An empty work list fails outright, and otherwise both lists must be the same length
        ' before entries are paired by index.
        If workMokujiList.Count() = 0 Then

            Return False

        ElseIf workMokujiList.Count() <> answerMokujiList.Count() Then

            Return False

        End If

        For i As Integer = 0 To workMokujiList.Count() - 1

            Dim workMokuji As Paragraph = workMokujiList(i)
            Dim workMokujiProp As ParagraphProperties = workMokuji.ParagraphProperties
            Dim workMarkRunProp As ParagraphMarkRunProperties = workMokujiProp.ParagraphMarkRunProperties

            Dim answerMokuji As Paragraph = answerMokujiList(i)
            Dim answerMokujiProp As ParagraphProperties = answerMokuji.ParagraphProperties
            Dim answerMarkRunProp As ParagraphMarkRunProperties = answerMokujiProp.ParagraphMarkRunProperties

            ' Each check compares the first matching child of the paragraph-mark run properties
            ' through a base-class helper, so the mark's formatting decides the result, not the
            ' text runs.
            If IsSameVal_OpenXmlLeafElement(Of Bold)(workMarkRunProp.GetFirstChild(Of Bold)(), answerMarkRunProp.GetFirstChild(Of Bold)()) = False Then

                Return False

            ElseIf IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(workMarkRunProp.GetFirstChild(Of BoldComplexScript)(), answerMarkRunProp.GetFirstChild(Of BoldComplexScript)()) = False Then

                Return False

            ElseIf IsSameVal_OpenXmlLeafElement(Of Caps)(workMarkRunProp.GetFirstChild(Of Caps)(), answerMarkRunProp.GetFirstChild(Of Caps)()) = False Then

                Return False

            ElseIf IsSameVal_OpenXmlLeafElement(Of SmallCaps)(workMarkRunProp.GetFirstChild(Of SmallCaps)(), answerMarkRunProp.GetFirstChild(Of SmallCaps)()) = False Then

                Return False

            ElseIf IsSameVal_OpenXmlLeafElement(Of FontSize)(workMarkRunProp.GetFirstChild(Of FontSize)(), answerMarkRunProp.GetFirstChild(Of FontSize)()) = False Then

                Return False

            ElseIf IsSameTabs(workMokujiProp.Tabs, answerMokujiProp.Tabs) = False Then

                Return False

            ElseIf GetText(workMokuji.GetFirstChild(Of Hyperlink)()).Equals(GetText(answerMokuji.GetFirstChild(Of Hyperlink)())) = False Then

                ' The text of the first direct Hyperlink child must match exactly.
                Return False

            End If

        Next

        Return True


    End Function

    ''' <summary>
    ''' Collects the unbroken run of sibling paragraphs that start at startParagraph and each hold a
    ''' direct Hyperlink child; the first paragraph without one ends the list. Example: three linked
    ''' paragraphs followed by a plain one give three entries, and a start paragraph without a link
    ''' gives an empty list.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim list As New List(Of Paragraph)
        Dim p As Paragraph = startParagraph

        Do While p.GetFirstChild(Of Hyperlink)() IsNot Nothing

            list.Add(p)
            p = p.NextSibling(Of Paragraph)()

        Loop

        Return list

    End Function

    ''' <summary>
    ''' Two absent tab collections count as equal, and one absent as different. Otherwise the
    ''' TabStop elements are paired in document order and only Val and Leader are compared, not
    ''' positions. Example: a right tab with a dot leader on both sides returns True.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean

        If work Is Nothing AndAlso answer Is Nothing Then

            Return True

        ElseIf work Is Nothing OrElse answer Is Nothing Then

            Return False

        End If

        Dim workTabs As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim answerTabs As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        ' Checking the counts first keeps answerTabs(i) in range inside the loop.
        If workTabs.Count <> answerTabs.Count Then

            Return False

        End If

        For i As Integer = 0 To workTabs.Count - 1

            Dim workTab As TabStop = workTabs(i)
            Dim answerTab As TabStop = answerTabs(i)

            If Not IsSameVal_OpenXmlSimpleType(workTab.Val, answerTab.Val, Nothing) Then

                Return False

            ElseIf Not IsSameVal_OpenXmlSimpleType(workTab.Leader, answerTab.Leader, Nothing) Then

                Return False

            End If

        Next

        Return True

    End Function

End Class
