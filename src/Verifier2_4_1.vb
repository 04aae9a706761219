' Checks the hyperlink on the target text in the worked document by one of two routes. If
' getHyperLink finds a hyperlink element, its relationship is looked up by id in both documents,
' and the external flag and URI must match the answer's. Otherwise the text is expected as a field
' inside a drawing in the paragraph found for it. GetRuns takes the runs between the field's begin
' and end characters, GetRunsText joins their text, and the first field code must equal
' FieldCodeText exactly.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports System.Text

Public Class Verifier2_4_1
    Inherits AbstractWordprocessingDocumentVerifier

#Region "Objects"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workHyperlink As Hyperlink = WorkDocument.getHyperLink(TargetText, False)
        If workHyperlink IsNot Nothing Then
            ' The relationship is matched by comparing its id with the hyperlink's id attribute as
            ' strings.
            Dim workHyperlinkRelationship As HyperlinkRelationship = WorkDocument.Document.MainDocumentPart.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id.ToString() = workHyperlink.Id.Value)
            Dim answerHyperlink As Hyperlink = AnswerDocument.getHyperLink(TargetText, False)
            Dim answerHyperlinkRelationship As HyperlinkRelationship = AnswerDocument.Document.MainDocumentPart.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id.ToString() = answerHyperlink.Id.Value)

            If workHyperlinkRelationship.IsExternal <> answerHyperlinkRelationship.IsExternal Then
                Return False
            ElseIf workHyperlinkRelationship.Uri.ToString() <> answerHyperlinkRelationship.Uri.ToString() Then
                Return False
            End If
        Else
            ' Field route: the outer paragraph is found by TargetText, then the first GraphicData
            ' in it, then the first paragraph inside that whose text contains TargetText.
            Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
            Dim workGraphicData As DocumentFormat.OpenXml.Drawing.GraphicData = workParagraph.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData).FirstOrDefault
            Dim workTargetParagraph As Paragraph = workGraphicData.Descendants(Of Paragraph).FirstOrDefault(Function(p) p.InnerText.Contains(TargetText))
            Dim workRuns As IEnumerable(Of Run) = GetRuns(workTargetParagraph)
            If workRuns Is Nothing Then
                Return False
            End If

            Dim workRunsText As String = GetRunsText(workRuns)
            ' Runs holding only the field code or the separate character add nothing, because
            ' GetRunsText reads only Text and TabChar, so the joined text is the field's displayed
            ' result.
            If TargetText <> workRunsText Then
                Return False
            End If

            Dim workFieldCode = workTargetParagraph.Descendants(Of FieldCode).FirstOrDefault()
            If workFieldCode Is Nothing Then
                Return False
            End If
            If FieldCodeText <> workFieldCode.Text Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    '''  Runsを取得する
    ''' </summary>
    Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)
        Dim runs As IEnumerable(Of Run) = paragraph.Descendants(Of Run)()
        Dim beginFieldIndex As Integer
        Dim endFieldIndex As Integer
        ' Begin and end are the first runs whose first FieldChar has that type, so with several
        ' fields in the paragraph only the first begin and the first end are used.
        Dim beginFieldRun As Run = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If beginFieldRun Is Nothing Then
            Return Nothing
        End If
        beginFieldIndex = runs.IndexOf(beginFieldRun)
        Dim endFieldRun As Run = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.End)
        If endFieldRun Is Nothing Then
            Return Nothing
        End If
        endFieldIndex = runs.IndexOf(endFieldRun)

        ' Keeps runs strictly between the two markers by position. For example, with begin at 0
        ' and end at 5, runs 1 to 4 remain, and if end precedes begin the result is empty.
        Return runs.Where(Function(r) beginFieldIndex < runs.IndexOf(r) AndAlso runs.IndexOf(r) < endFieldIndex)

    End Function

    ''' <summary>
    ''' Runs内のテキストを取得する
    ''' </summary>
    Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
        Dim strBuffer As StringBuilder = New StringBuilder()
        For Each currentRun As Run In Runs
            ' Each run adds only its first Text. A run with no Text adds one tab if it holds a
            ' TabChar, and otherwise nothing.
            Dim runText = currentRun.Descendants(Of Text).FirstOrDefault()
            If runText IsNot Nothing Then
                strBuffer.Append(runText.Text)
            Else
                Dim tabCharacter = currentRun.Descendants(Of TabChar).FirstOrDefault()
                If tabCharacter IsNot Nothing Then
                    strBuffer.Append(vbTab)
                End If
            End If
        Next
        Return strBuffer.ToString()
    End Function

    Private Const TargetText As String = "にこやか健康保険組合　広報部"
    Private Const FieldCodeText As String = " HYPERLINK ""http://www.kenpo123.com/"" "

#End Region

End Class
