' Checks section layout in the work document against the answer document around a numbered range
' of paragraphs whose text equals the start and end constants. The paragraph just before the start
' paragraph must carry its own section properties, and the line pitch and type of its document
' grid are compared. The columns come from the section properties of the paragraph just after the
' end paragraph, or from the body-level ones when that element is Nothing, and their count,
' spacing and separator are compared. Any missing element on the work side returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' セクションの設定
''' </summary>
Public Class Verifier5_1_3
	Inherits AbstractWordprocessingDocumentVerifier

#Region "Constant/ReadOnly"
	''' <summary>
	''' Both markers must equal a paragraph's whole inner text; partial text does not match.
	''' </summary>
	Private Const MeanTextStart As String = "ビジネスマナー"
	Private Const MeanTextEnd As String = "MS Office（応用）"
#End Region

#Region "Method"
	''' <summary>
	''' 検証処理を実行する
	''' </summary>
	''' <returns>あっていればTrue</returns>
	Protected Overrides Function VerifyInner() As Boolean
		' Requiring NumberingProperties means a plain paragraph with the same text is passed over,
		' so the first numbered item with that text becomes the marker.
		Dim startParagraph = Me.WorkDocument.GetParagraphs().FirstOrDefault(Function(p) p.InnerText.Equals(MeanTextStart) And p.Descendants(Of NumberingProperties).FirstOrDefault IsNot Nothing)
		If startParagraph Is Nothing Then Return False
		Dim endParagraph = Me.WorkDocument.GetParagraphs().FirstOrDefault(Function(p) p.InnerText.Equals(MeanTextEnd) And p.Descendants(Of NumberingProperties).FirstOrDefault IsNot Nothing)
		If endParagraph Is Nothing Then Return False

		Dim paragraphs = Me.WorkDocument.GetParagraphs()
		' If the start marker sits at index 7, the paragraph checked for a section break is index
		' 6; an end marker at index 12 gives index 13.
		Dim beforeSectionIndex As Integer = paragraphs.IndexOf(startParagraph) - 1
		Dim afterSectionIndex As Integer = paragraphs.IndexOf(endParagraph) + 1

		Dim beforeSectionParagraph = paragraphs(beforeSectionIndex)
		Dim afterSectionParagraph = paragraphs(afterSectionIndex)

		' A section's properties are stored in the pPr of its last paragraph, so the paragraph
		' before the range must hold SectionProperties for the range to begin a new section.
		Dim beforeParagraphProperties = beforeSectionParagraph.ParagraphProperties
		If beforeParagraphProperties Is Nothing Then Return False
		Dim beforeSectionProperties = beforeParagraphProperties.SectionProperties
		If beforeSectionProperties Is Nothing Then Return False

           ' The answer document is found with the same predicates and offsets, and its values are
           ' read without the work side's Nothing checks.
           Dim ansStartParagraph = Me.AnswerDocument.GetParagraphs().FirstOrDefault(Function(p) p.InnerText.Equals(MeanTextStart) And p.Descendants(Of NumberingProperties).FirstOrDefault IsNot Nothing)
           Dim ansEndParagraph = Me.AnswerDocument.GetParagraphs().FirstOrDefault(Function(p) p.InnerText.Equals(MeanTextEnd) And p.Descendants(Of NumberingProperties).FirstOrDefault IsNot Nothing)

           Dim ansParagraphs = Me.AnswerDocument.GetParagraphs()
           Dim ansBeforeSectionIndex As Integer = ansParagraphs.IndexOf(ansStartParagraph) - 1
           Dim ansAfterSectionIndex As Integer = ansParagraphs.IndexOf(ansEndParagraph) + 1

           Dim ansBeforeSectionParagraph = ansParagraphs(ansBeforeSectionIndex)
           Dim ansBeforeSectionProperties = ansBeforeSectionParagraph.ParagraphProperties.SectionProperties

           Dim ansAfterSectionParagraph = ansParagraphs(ansAfterSectionIndex)
           Dim ansAfterParagraphProperties As New ParagraphProperties
           Dim ansAfterSectionProperties As New SectionProperties

           ' With no paragraph after the end marker, the body-level section properties are used.
           If ansAfterSectionParagraph IsNot Nothing Then
               ansAfterParagraphProperties = ansAfterSectionParagraph.ParagraphProperties
               ansAfterSectionProperties = ansAfterParagraphProperties.SectionProperties
           Else
               ansAfterSectionProperties = Me.AnswerDocument.GetSectionProperties
           End If

           Dim ansAfterSectionColumns = ansAfterSectionProperties.Elements(Of Columns).FirstOrDefault

           Dim afterSectionColumns As New Columns

           ' The work side makes the same choice, and the column count must already match here
           ' before the remaining checks run.
           If afterSectionParagraph IsNot Nothing Then
               Dim afterParaProp = afterSectionParagraph.ParagraphProperties
               If afterParaProp Is Nothing Then Return False
               Dim afterSecProp = afterParaProp.SectionProperties
               If afterSecProp Is Nothing Then Return False
               afterSectionColumns = afterSecProp.Elements(Of Columns).FirstOrDefault
               If afterSectionColumns Is Nothing Then Return False
               If Not IsSameVal_OpenXmlSimpleType(afterSectionColumns.ColumnCount, ansAfterSectionColumns.ColumnCount) Then Return False
           Else
               Dim afterSectionProperties = Me.WorkDocument.GetSectionProperties
               If afterSectionProperties Is Nothing Then Return False

               afterSectionColumns = afterSectionProperties.Elements(Of Columns).FirstOrDefault
               If afterSectionColumns Is Nothing Then Return False
               If Not IsSameVal_OpenXmlSimpleType(afterSectionColumns.ColumnCount, ansAfterSectionColumns.ColumnCount) Then Return False
           End If

           ' Grid pitch and type come from the section ending before the range, while spacing and
           ' separator come from the columns read above.
           Dim workDocGrid = beforeSectionProperties.Elements(Of DocGrid).FirstOrDefault

           Dim ansDocGrid = ansBeforeSectionProperties.Elements(Of DocGrid).FirstOrDefault

           If Not IsSameVal_OpenXmlSimpleType(workDocGrid.LinePitch, ansDocGrid.LinePitch) Then Return False
           If Not IsSameVal_OpenXmlSimpleType(workDocGrid.Type, ansDocGrid.Type) Then Return False
           If Not IsSameVal_OpenXmlSimpleType(afterSectionColumns.Space, ansAfterSectionColumns.Space) Then Return False
           ' A separator on only one side fails; its value is compared only when both carry it.
           If (afterSectionColumns.Separator Is Nothing) <> (ansAfterSectionColumns.Separator Is Nothing) Then Return False
           If afterSectionColumns.Separator IsNot Nothing AndAlso ansAfterSectionColumns.Separator IsNot Nothing Then
               If Not IsSameVal_OpenXmlSimpleType(afterSectionColumns.Separator, ansAfterSectionColumns.Separator) Then Return False
           End If

           Return True

	End Function
#End Region
End Class
