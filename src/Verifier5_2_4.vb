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

    ''' <summary>
    ''' Passes on either of two forms: a hyperlink element on the target text, or a HYPERLINK field
    ''' whose displayed text equals the target text.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim wh = WorkDocument.getHyperLink(TargetText, True)
        If wh IsNot Nothing Then

            Dim ah = AnswerDocument.getHyperLink(TargetText, True)

            ' The hyperlink element holds only a relationship id. The URI lives in the part's
            ' hyperlink relationships, so an id with no matching relationship fails.
            Dim whr = (From h In WorkDocument.Document.MainDocumentPart.HyperlinkRelationships
                       Where h.Id.Equals(wh.Id.Value)).FirstOrDefault()

            If whr Is Nothing Then
                Return False
            End If


            Dim ahr = (From h In AnswerDocument.Document.MainDocumentPart.HyperlinkRelationships
                       Where h.Id.Equals(ah.Id.Value)).FirstOrDefault()

            ' Compares AbsoluteUri, so the work and answer URIs must match in their absolute form.
            If Not whr.Uri.AbsoluteUri.Equals(ahr.Uri.AbsoluteUri) Then
                Return False               'URLがちがいます
            End If

            Dim wpg = wh.Ancestors(Of Paragraph).FirstOrDefault
            Dim wnp = wpg.NextSibling(Of Paragraph)
            ' The paragraph right after the link must still hold the domain text. This ties the
            ' link to its original paragraph.
            If Not wnp.InnerText.Contains(NextParagraphText) Then
                Return False                '元ファイルの段落と一致しません
            End If

        Else

            ' Field form: find the paragraph by the text that follows it, then check the paragraph
            ' just before it.
            Dim wpg = WorkDocument.GetParagraph(NextParagraphText, False, False, True)
            Dim rpg = wpg.PreviousSibling(Of Paragraph)

            Dim wrs = GetRuns(rpg)
            If wrs Is Nothing Then
                Return False            'モックファイルではフィールド(HYPERLINK)のRunを認識できません
            End If

            Dim wst = GetRunsText(wrs)
            If Not wst.Equals(TargetText) Then
                Return False            '段落とRun配列のテキストが一致しません
            End If

            Dim wfc = rpg.Descendants(Of FieldCode).FirstOrDefault()
            If wfc Is Nothing Then
                Return False            '段落に指定のフィールド(HYPERLINK)が定義されていません
            End If

            ' Exact match, including the leading and trailing spaces, so added switches or
            ' different spacing fail.
            If Not wfc.Text.Equals(FieldCodeText) Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the runs strictly between the first Begin and the first End field character. Returns
    ''' Nothing when either is absent. For example, Begin at run 0 and End at run 4 give runs 1 to
    ''' 3.
    ''' </summary>
    Private Function GetRuns(targetParagraph As Paragraph) As IEnumerable(Of Run)

        Dim runs = targetParagraph.Descendants(Of Run)

        Dim fdrRun = targetParagraph.Descendants(Of Run)().
    FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If fdrRun Is Nothing Then
            Return Nothing
        Else
            Dim num1 = runs.IndexOf(fdrRun)
            Dim sdrRun = targetParagraph.Descendants(Of Run)().
        FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.End)
            If sdrRun Is Nothing Then
                Return Nothing
            Else
                Dim num2 = runs.IndexOf(sdrRun)
                Dim resultRuns = runs.Where(Function(r) num1 < runs.IndexOf(r) AndAlso runs.IndexOf(r) < num2)
                Return resultRuns
            End If
        End If

    End Function

    ''' <summary>
    ''' Takes only the first Text of each run. Instruction runs hold FieldCode, not Text, so only
    ''' the displayed result adds text. A run with a tab but no text adds a tab character.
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
