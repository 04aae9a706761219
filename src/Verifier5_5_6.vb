' Checks paragraph styles around the paragraph found by TargetText. The paragraph before it, the
' paragraph itself and the one after it must carry the same style IDs as the matching three
' paragraphs in the answer document. GetAroundParagraphByText builds each three-item window, and
' VerifyInner compares them position by position.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText = "静岡県"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraphList = GetAroundParagraphByText(WorkDocument, TargetText, False)
        Dim answerParagraphList = GetAroundParagraphByText(AnswerDocument, TargetText, False)

        If workParagraphList Is Nothing Then Return False
        If Not workParagraphList.Count = answerParagraphList.Count Then Return False

        For index As Integer = 0 To workParagraphList.Count - 1

            Dim work = workParagraphList(index)
            Dim answer = answerParagraphList(index)

            ' A neighbour missing on one side only fails; missing on both sides, as at the start
            ' or end of the body, is skipped.
            If work Is Nothing Xor answer Is Nothing Then Return False
            If work Is Nothing AndAlso answer Is Nothing Then Continue For

            '段落スタイルチェック
            Dim workStyle = work.Descendants(Of ParagraphStyleId).FirstOrDefault
            Dim answerStyle = answer.Descendants(Of ParagraphStyleId).FirstOrDefault
            ' Only the first ParagraphStyleId under the paragraph is used; no style on either side
            ' counts as a match.
            If workStyle Is Nothing Xor answerStyle Is Nothing Then Return False
            If workStyle Is Nothing AndAlso answerStyle Is Nothing Then Continue For

            If Not IsSameVal_OpenXmlSimpleType(workStyle.Val, answerStyle.Val) Then Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns Nothing when the text is not found, otherwise exactly three items with Nothing in
    ''' empty neighbour slots. The sibling lookups skip sibling elements of other types, such as a
    ''' table lying between two paragraphs.
    ''' </summary>
    Private Function GetAroundParagraphByText(document As WordprocessingDocument, text As String, isLike As Boolean) As List(Of Paragraph)

        Dim paraList = New List(Of Paragraph)
        Dim para = document.GetParagraph(text, isLike, False, True)

        If para Is Nothing Then Return Nothing

        If para.PreviousSibling(Of Paragraph) Is Nothing Then
            paraList.Add(Nothing)
        Else
            paraList.Add(para.PreviousSibling(Of Paragraph))
        End If

        paraList.Add(para)

        If para.NextSibling(Of Paragraph) Is Nothing Then
            paraList.Add(Nothing)
        Else
            paraList.Add(para.NextSibling(Of Paragraph))
        End If

        Return paraList
    End Function


End Class
