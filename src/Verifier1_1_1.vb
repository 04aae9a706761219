' Checks that the last section of the work document matches the answer's last section in page
' margins, document grid type, line pitch and orientation, and that every other section with a
' page size is landscape. It also requires the last body paragraph to carry the same RsidR as that
' section, and exactly one body paragraph to do so. Any missing element in the work document
' returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' Descendants also finds section properties nested in paragraph properties, and the last
        ' one in document order belongs to the final section.
        Dim targetSection = WorkDocument.Body.Descendants(Of SectionProperties)().LastOrDefault

        If targetSection Is Nothing Then
            Return False
        End If

        Dim targetPara = WorkDocument.Body.Elements(Of Paragraph)().LastOrDefault

        If targetPara Is Nothing Then
            Return False
        End If

        ' Example: if the section's RsidR is 00A1 and the last paragraph's RsidParagraphAddition
        ' is also 00A1, this passes; the count below then fails if any other body paragraph also
        ' has 00A1.
        If Not IsSameVal_OpenXmlSimpleType(targetSection.RsidR,
                        targetPara.RsidParagraphAddition) Then Return False


        If WorkDocument.Body.Elements(Of Paragraph).Where(Function(p)
                                                              Return IsSameVal_OpenXmlSimpleType(p.RsidParagraphAddition,
                        targetSection.RsidR)
                                                          End Function).Count <> 1 Then Return False

        Dim workDocGrid = targetSection.Descendants(Of DocGrid)().FirstOrDefault

        If workDocGrid Is Nothing Then
            Return False
        End If


        Dim workPageSize = targetSection.Elements(Of PageSize)().FirstOrDefault

        If workPageSize Is Nothing Then
            Return False
        End If

        Dim answerSection = AnswerDocument.Body.Descendants(Of SectionProperties)().LastOrDefault
        Dim answerDocGrid = answerSection.Descendants(Of DocGrid)().FirstOrDefault

        Dim answerPageSize = answerSection.Elements(Of PageSize)().FirstOrDefault
        Dim workPageMargin = targetSection.Elements(Of PageMargin).FirstOrDefault
        Dim answerPageMargin = answerSection.Elements(Of PageMargin).FirstOrDefault

        If Not ComparePageMargin(workPageMargin,
                                answerPageMargin,
                                    0, 0, 0, 0) Then Return False

        If Not IsSameVal_OpenXmlSimpleType(workDocGrid.Type,
                       answerDocGrid.Type) Then Return False

        If Not IsSameVal_OpenXmlSimpleType(workDocGrid.LinePitch,
                        answerDocGrid.LinePitch) Then Return False

        If Not IsSameVal_OpenXmlSimpleType(workPageSize.Orient,
                        answerPageSize.Orient) Then Return False

        ' Sections without a PageSize are skipped, but one whose Orient is absent fails, because a
        ' missing orientation is not treated as landscape here.
        For Each ws In WorkDocument.Body.Descendants(Of SectionProperties)
            If ws.Equals(targetSection) Then Continue For

            Dim wp = ws.Elements(Of PageSize)().FirstOrDefault()

            If wp Is Nothing Then Continue For

            If wp.Orient Is Nothing OrElse
                wp.Orient.Value <> PageOrientationValues.Landscape Then Return False
        Next

        Return True

    End Function

End Class
