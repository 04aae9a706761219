' Checks that 高山植物 was inserted as an internal link in the paragraph holding the target sentence.
' VerifyInner first asks the work document for a Hyperlink found by that text, and its Anchor must
' then equal the answer document's. Without one, it accepts a complex field instead. GetRuns
' isolates the runs between the field's Begin and End markers, GetRunsText joins their text, and
' the paragraph's first FieldCode must hold exactly the HYPERLINK instruction. Either route
' records a body-level paragraph index that must equal the target sentence's.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "高山植物"
    Private Const TargetParagraphText As String = "3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、"
    ''' <summary>
    ''' Compared with String.Equals, so the leading and trailing spaces and the two spaces after
    ''' HYPERLINK must all be present; \l makes the field point at a bookmark rather than a URL.
    ''' </summary>
    Private Const FieldCodeText As String = " HYPERLINK  \l ""_参考：高山植物"" "

    Protected Overrides Function VerifyInner() As Boolean
        Dim workInsertParagraph As Paragraph = Nothing
        Dim workInsertParagraphIndex As Integer     'WordDocument.Body.ChildElementにおける「3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、」の段落のIndex

        Dim hyperLinkWorkDocument As Hyperlink = WorkDocument.getHyperLink(TargetText, False)
        If (hyperLinkWorkDocument IsNot Nothing) Then
            Dim hyperLinkAnswerDocument As Hyperlink = AnswerDocument.getHyperLink(TargetText, False)
            workInsertParagraph = hyperLinkWorkDocument.Ancestors(Of Paragraph).FirstOrDefault
            workInsertParagraphIndex = WorkDocument.Body.ChildElements.IndexOf(workInsertParagraph)

            'ハイパーリンクが存在する
            'WordDocument.BodyのHyperlinkとAnswerDocument.BodyのHyperlink.Anchorが一致する
            If Not IsSameVal_OpenXmlSimpleType(hyperLinkWorkDocument.Anchor, hyperLinkAnswerDocument.Anchor, Nothing) Then
                Return False
            End If
        Else
            workInsertParagraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
            If workInsertParagraph Is Nothing Then
                Return False
            End If
            workInsertParagraphIndex = WorkDocument.Body.ChildElements.IndexOf(workInsertParagraph)
            ' Nothing here means the paragraph lacks a Begin or an End field character, so no
            ' field was inserted.
            Dim workRunsTextAddFieldCode As IEnumerable(Of Run) = GetRuns(workInsertParagraph)
            'Runの挿入がない
            If workRunsTextAddFieldCode Is Nothing Then
                Return False
            End If
            '「高山植物」が入力されている
            Dim workRunsTextAddFieldCodeText As String = GetRunsText(workRunsTextAddFieldCode)
            If Not workRunsTextAddFieldCodeText.Equals(TargetText) Then
                Return False
            End If
            'Runに"FieldCode"要素がある 
            Dim workFieldCode As FieldCode = workInsertParagraph.Descendants(Of FieldCode).FirstOrDefault
            If workFieldCode Is Nothing Then
                Return False
            End If
            'FieldCodeにある"HYPERLINK  \l ""_参考：高山植物"" "が記述されている
            If Not (workFieldCode.Text.Equals(FieldCodeText)) Then
                Return False
            End If
        End If
        '「3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、」の段落の位置と
        '「高山植物」を挿入した段落の位置が一致する
        Dim workTargetParagraph As Paragraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If workTargetParagraph Is Nothing Then
            Return False
        End If
        Dim workTargetParagraphIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(workTargetParagraph)
        If Not (workInsertParagraphIndex = workTargetParagraphIndex) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    '''  指定されたParagraph内からフィールドのコードを構成するRunを返す
    ''' </summary>
    ''' <param name="paragraph">検証対象のParagraph</param>
    ''' <returns></returns>
    Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)
        ' Descendants is a lazy query, so each FirstOrDefault, IndexOf and the returned Where walk
        ' the paragraph's runs again.
        Dim runsInParagraph As IEnumerable(Of Run) = paragraph.Descendants(Of Run)
        ' Only the first FieldChar inside each run is inspected; the first run whose FieldChar is
        ' Begin marks the field start.
        Dim startFieldChar As Run = runsInParagraph.FirstOrDefault(
            Function(r As Run) (r.Descendants(Of FieldChar)().FirstOrDefault IsNot Nothing) _
            AndAlso (r.Descendants(Of FieldChar)().FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin))
        If (startFieldChar Is Nothing) Then
            Return Nothing
        End If
        Dim startFieldCharIndex As Integer = runsInParagraph.IndexOf(startFieldChar)
        Dim endFieldChar As Run = paragraph.Descendants(Of Run).FirstOrDefault(
            Function(r As Run) (r.Descendants(Of FieldChar)().FirstOrDefault IsNot Nothing) _
            AndAlso (r.Descendants(Of FieldChar)().FirstOrDefault.FieldCharType.Value = FieldCharValues.End))
        If (endFieldChar Is Nothing) Then
            Return Nothing
        End If
        ' Example: runs Begin, instruction, Separate, result, End sit at positions 0 to 4, so runs
        ' 1 to 3 are returned.
        Dim endFieldCharIndex = runsInParagraph.IndexOf(endFieldChar)
        ' Deferred query, so it is evaluated only when enumerated. endFieldCharIndex holds
        ' the End run's index, and both boundary runs are excluded.
        Return runsInParagraph.Where(Function(r As Run) startFieldCharIndex < runsInParagraph.IndexOf(r) AndAlso runsInParagraph.IndexOf(r) < endFieldCharIndex)
    End Function

    ''' <summary>
    '''  複数のRunからText,TAB要素を連結し、文字列を取得する。
    ''' </summary>
    ''' <param name="Runs">検証対象のRuns</param>
    ''' <returns></returns>
    Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
        Dim sb As New System.Text.StringBuilder
        For Each workRun As Run In Runs
            ' A run adds its first Text if it has one, otherwise a tab for a TabChar, otherwise
            ' nothing, so field-character runs contribute no text.
            Dim t As Wordprocessing.Text = workRun.Descendants(Of Wordprocessing.Text)().FirstOrDefault
            If t IsNot Nothing Then
                sb.Append(t.Text)
                Continue For
            End If

            Dim tab As TabChar = workRun.Descendants(Of TabChar)().FirstOrDefault
            If tab IsNot Nothing Then
                sb.Append(ControlChars.Tab)
                Continue For
            End If
        Next
        Return sb.ToString
    End Function
End Class
