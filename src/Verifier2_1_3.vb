Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary> セクション区切り </summary>
Public Class Verifier2_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Paragraph text that marks where the required section break must fall; the paragraph before
    ''' it has to end the preceding section.
    ''' </summary>
    Private Const TargetText As String = "*** 参加確認書 ***"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then Return False
        '次のセクションを取得
        Dim workParagraphIndex = WorkDocument.Body.Elements(Of Paragraph)().IndexOf(workParagraph)
        ' WordprocessingML stores a non-final section's properties in the last paragraph of that
        ' section, so a sectPr here means a break comes right before the target.
        Dim previousParagraph = WorkDocument.Body.Elements(Of Paragraph)()(workParagraphIndex - 1)
        Dim workSectionProperties = (previousParagraph.Descendants(Of SectionProperties)()).FirstOrDefault()
        If (workSectionProperties Is Nothing) Then Return False
        '指定のデータで確認
        Dim workNextSection = WorkDocument.Body.Descendants(Of SectionProperties)() _
                                        .Where(Function(s) (s.RsidSect.Value = workSectionProperties.RsidR.Value _
                                                                 OrElse s.RsidSect.Value = workSectionProperties.RsidSect.Value) _
                                                                 AndAlso Not s.Equals(workSectionProperties)) _
                                        .LastOrDefault()

        ' With no section properties linked by revision IDs, the document's last SectionProperties
        ' is used instead, which describes the final section.
        If (workNextSection Is Nothing) Then
            workNextSection = WorkDocument.Body.Descendants(Of SectionProperties)() _
                                        .LastOrDefault()
        End If
        ' The break type is read from the chosen next-section properties, not from the properties
        ' found on the preceding paragraph.
        Dim workSectionType = (workNextSection.Elements(Of SectionType)()).FirstOrDefault()
        ' A missing SectionType passes, because WordprocessingML treats an absent type as a
        ' next-page break.
        If (Not (workSectionType) Is Nothing) Then
            ' Any explicit type other than NextPage, such as Continuous or EvenPage, fails
            ' verification.
            If (workSectionType.Val.Value) <> SectionMarkValues.NextPage Then
                Return False
            End If
        End If

        Return True
    End Function
End Class
