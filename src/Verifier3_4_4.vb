' Checks that an endnote reference comes immediately after the run whose first text ends with the
' target phrase. It also checks that the endnote holds exactly the expected text and contains a
' single run style, and that no body paragraph still matches that text. GetEndnote finds the
' endnote by its id in the endnotes part.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        '「環濠」で終わる段落にポインタを移動
        Dim runs As IEnumerable(Of Run) = Me.WorkDocument.Document.MainDocumentPart.RootElement.Descendants(Of Run)()
        ' Only the first Text element of each run is tested, so the phrase must end that element.
        Dim firstRun As Run = runs.Where(Function(r) r.Elements(Of Text).FirstOrDefault() IsNot Nothing AndAlso r.Elements(Of Text).FirstOrDefault().Text.EndsWith("「環濠")).FirstOrDefault()
        If firstRun Is Nothing Then
            Return False
        End If

        '次のRunにEndnoteReferenceがあるはず
        Dim index = runs.IndexOf(firstRun)
        ' Fails when the matched run is the last run in the document. Runs are listed in document
        ' order, so the next run may belong to the following paragraph.
        If runs.Count() - 1 < index + 1 Then
            Return False
        End If
        Dim secondRun As Run = runs.ElementAt(index + 1)
        Dim endnoteReference As EndnoteReference = secondRun.Elements(Of EndnoteReference)().FirstOrDefault()
        If endnoteReference Is Nothing Then
            Return False
        End If
        'スタイルが設定されていることを確認
        Dim id As Long = endnoteReference.Id.Value
        ' The id is read as Long and narrowed to Integer for the lookup.
        Dim endnote As Endnote = Me.GetEndnote(Me.WorkDocument, CInt(id))
        If endnote Is Nothing Then
            Return False
        End If

        '1文字分のスタイルが設定されている必要がある
        If endnote.Descendants(Of RunStyle).Count() = 1 Then
            If "外部からの侵入者を防ぐための堀".Equals(endnote.InnerText.Trim()) Then
                '文字列は削除されていること
                If Me.WorkDocument.GetParagraph("外部からの侵入者を防ぐための堀", True, True, True) Is Nothing Then
                    Return True
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns Nothing when there is no endnotes part, the part has no root element, or no endnote
    ''' has the given id.
    ''' </summary>
    Protected Function GetEndnote(document As WordprocessingDocument, id As Integer) As Endnote
        Dim endnotePart As DocumentFormat.OpenXml.Packaging.EndnotesPart = document.Document.MainDocumentPart.EndnotesPart
        If endnotePart Is Nothing Then
            Return Nothing
        End If
        Dim endnotes As Endnotes = endnotePart.Endnotes
        If endnotes Is Nothing Then
            Return Nothing
        End If
        Return endnotes.Elements(Of Endnote)().Where(Function(e) e.Id.Value = id).FirstOrDefault()
    End Function
End Class
