' Checks that the work document contains a hyperlink with the target display text, accepting two
' encodings. When a Hyperlink element is found, its relationship URL is compared with the answer
' document's, and the following paragraph is checked. Otherwise the link is expected as a
' HYPERLINK field, and its displayed runs and field code are checked. GetRuns isolates the runs
' inside the field, and GetRunsText joins their text.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports System.Text

Public Class Verifier5_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetURL As String = "http://grazie-italiano.com/"
    Private Const TargetText As String = "グラッチェ・イタリア―ノ"
    Private Const NextParagraphText As String = "grazie-italiano.com"
    Private Const FieldCodeText As String = " HYPERLINK ""http://grazie-italiano.com/"" "

    Protected Overrides Function VerifyInner() As Boolean

        Dim workHyperlink = WorkDocument.getHyperLink(TargetText, True)
        If workHyperlink IsNot Nothing Then

            Dim answerHyperlink = AnswerDocument.getHyperLink(TargetText, True)

            ' A Hyperlink element holds only a relationship Id, while the URL sits in the main
            ' part's hyperlink relationships, so it is looked up there by that Id.
            Dim workRelationship = (From h In WorkDocument.Document.MainDocumentPart.HyperlinkRelationships
                       Where h.Id.Equals(workHyperlink.Id.Value)).FirstOrDefault()

            If workRelationship Is Nothing Then
                Return False
            End If


            Dim answerRelationship = (From h In AnswerDocument.Document.MainDocumentPart.HyperlinkRelationships
                       Where h.Id.Equals(answerHyperlink.Id.Value)).FirstOrDefault()

            ' The answer document's relationship sets the expected URL, and both are compared in
            ' AbsoluteUri form.
            If Not workRelationship.Uri.AbsoluteUri.Equals(answerRelationship.Uri.AbsoluteUri) Then
                Return False               'URLがちがいます
            End If

            ' The paragraph right after the one holding the link must contain the plain domain
            ' text.
            Dim workParagraph = workHyperlink.Ancestors(Of Paragraph).FirstOrDefault
            Dim workNextParagraph = workParagraph.NextSibling(Of Paragraph)
            If Not workNextParagraph.InnerText.Contains(NextParagraphText) Then
                Return False                '元ファイルの段落と一致しません
            End If

        Else

            ' In the field branch, the domain-text paragraph is found first, and the field is
            ' expected in the paragraph just before it.
            Dim workNextParagraph = WorkDocument.GetParagraph(NextParagraphText, False, False, True)
            Dim workParagraph = workNextParagraph.PreviousSibling(Of Paragraph)

            Dim workRuns = GetRuns(workParagraph)
            If workRuns Is Nothing Then
                Return False            'モックファイルではフィールド(HYPERLINK)のRunを認識できません
            End If

            Dim workRunsText = GetRunsText(workRuns)
            If Not workRunsText.Equals(TargetText) Then
                Return False            '段落とRun配列のテキストが一致しません
            End If

            Dim workFieldCode = workParagraph.Descendants(Of FieldCode).FirstOrDefault()
            If workFieldCode Is Nothing Then
                Return False            '段落に指定のフィールド(HYPERLINK)が定義されていません
            End If

            ' The match is exact, including the spaces around the instruction.
            If Not workFieldCode.Text.Equals(FieldCodeText) Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the runs strictly between the first run whose first FieldChar is Begin and the first
    ''' run whose first FieldChar is End, or Nothing if either is missing. For runs begin 0,
    ''' instruction 1, separate 2, display 3 and end 4, it yields runs 1 to 3.
    ''' </summary>
    Private Function GetRuns(targetParagraph As Paragraph) As IEnumerable(Of Run)

        Dim runs = targetParagraph.Descendants(Of Run)

        Dim beginRun = targetParagraph.Descendants(Of Run)().
    FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If beginRun Is Nothing Then
            Return Nothing
        Else
            Dim beginIndex = runs.IndexOf(beginRun)
            Dim endRun = targetParagraph.Descendants(Of Run)().
        FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.End)
            If endRun Is Nothing Then
                Return Nothing
            Else
                Dim endIndex = runs.IndexOf(endRun)
                Return runs.Where(Function(r) beginIndex < runs.IndexOf(r) AndAlso runs.IndexOf(r) < endIndex)
            End If
        End If

    End Function

    ''' <summary>
    ''' Each run adds its first Text, or a tab if it has only a TabChar. In the field example, the
    ''' instruction run holds a FieldCode and the separate run holds no Text, so only run 3's text
    ''' comes back.
    ''' </summary>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        Dim stb = New StringBuilder
        For Each currentRun In Runs

            Dim runText = currentRun.Descendants(Of Text).FirstOrDefault()
            If runText IsNot Nothing Then
                stb.Append(runText.Text)
            Else
                Dim t = currentRun.Descendants(Of TabChar).FirstOrDefault()
                If t IsNot Nothing Then
                    stb.Append(ControlChars.Tab)
                End If
            End If

        Next

        Return stb.ToString

    End Function

End Class
