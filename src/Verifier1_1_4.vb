' Checks a two-column section covering the text between the paragraphs found for MeanTextStart and
' MeanTextEnd. The paragraph just before the start must be empty and have paragraph properties.
' The paragraph just after the end must carry section properties with exactly two columns of
' unequal width, the first wider than the second, and no separator line.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MeanTextStart As String = "必要な道具と素材"
    Private Const MeanTextEnd As String = "目数段数カウンター"

    Protected Overrides Function VerifyInner() As Boolean

        Dim meanStartPara = WorkDocument.GetParagraph(MeanTextStart, True, False, True)
        If meanStartPara Is Nothing Then Return False

        Dim meanEndPara = WorkDocument.GetParagraph(MeanTextEnd, True, False, True)
        If meanEndPara Is Nothing Then Return False

        Dim paras = WorkDocument.GetParagraphs()

        ' Indexes in the full paragraph list locate the neighbours; for example, with the start at
        ' 10 and the end at 15, paragraphs 9 and 16 are examined.
        Dim startNo = paras.IndexOf(meanStartPara)
        Dim endNo = paras.IndexOf(meanEndPara)
        Dim targetPara = paras(startNo - 1)
        Dim nextPara = paras(endNo + 1)
        Dim targetParagraph = New WordprocessingDocument.ParagraphWrapper(WorkDocument, targetPara)
        If Not String.IsNullOrEmpty(targetParagraph.Text) Then Return False

        Dim targetPpr = targetPara.ParagraphProperties
        If targetPpr Is Nothing Then Return False

        Dim nextPpr = nextPara.ParagraphProperties
        If nextPpr Is Nothing Then Return False

        Dim targetSecPr = nextPpr.SectionProperties
        If targetSecPr Is Nothing Then Return False

        Dim nextSecPr = nextPpr.SectionProperties
        If nextSecPr Is Nothing Then Return False

        ' Section properties stored in a paragraph's properties close the section that ends with
        ' that paragraph, so these columns belong to the range just before it.
        Dim targetCols = nextSecPr.Elements(Of Columns)().FirstOrDefault
        If targetCols Is Nothing Then Return False

        If targetCols.ColumnCount Is Nothing OrElse 2 <> targetCols.ColumnCount.Value Then Return False
        ' EqualWidth must be present and false; an absent attribute also fails.
        If targetCols.EqualWidth Is Nothing OrElse targetCols.EqualWidth.Value Then Return False

        Dim targetColumns = targetCols.Elements(Of Column)

        Dim firstWidth = CInt(targetColumns(0).Width.Value)
        Dim secondWidth = CInt(targetColumns(1).Width.Value)

        ' Widths are in twentieths of a point; for example, 5000 and 3000 pass, while 3000 and
        ' 3000 fail.
        If secondWidth >= firstWidth Then Return False
        ' A missing Separator counts as no line.
        If Not targetCols.Separator Is Nothing AndAlso
                         targetCols.Separator.Value Then Return False


        Return True

    End Function

End Class
