' Checks the work document's footer page numbering. The settings must have no EvenAndOddHeaders
' element, the body no TitlePage, and every SdtBlock in every footer part must render as a PAGE
' field. A block that carries a justification must be centered. At least one centered page-number
' block must exist for the check to pass.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text.RegularExpressions

Public Class Verifier3_6_2
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' [奇数ページと偶数ページを指定した印刷内容にする]がFalseであるか
        Dim workSettings As Settings = WorkDocument.Settings.Base
        If Not workSettings.Elements(Of EvenAndOddHeaders)().Count() = 0 Then Return False

        ' [先頭のページのヘッダーとフッターを別に指定する]がFalseであるか
        Dim workTitlePage As TitlePage = WorkDocument.Body.Descendants(Of TitlePage)().FirstOrDefault()
        If Not workTitlePage Is Nothing Then Return False

        ' フッターを追加しているか
        Dim hasFooter As Boolean = False
        For Each footerPart As FooterPart In WorkDocument.Document.MainDocumentPart.FooterParts
            For Each sdtBlock As SdtBlock In footerPart.Footer.Descendants(Of SdtBlock)()

                ' フッターの内容がコンテンツコントロール（ページ番号）であるか
                Dim isPageNumber = Regex.IsMatch(sdtBlock.InnerText, "^\[PAGE   \\\* MERGEFORMAT\d+\]")
                If Not isPageNumber Then Return False

                ' フッターが中央揃えであるか
                Dim justification As Justification = sdtBlock.Descendants(Of Justification)().FirstOrDefault()
                ' Blocks without a justification are skipped and do not set hasFooter.
                If justification Is Nothing Then Continue For
                ' Compares the raw attribute text, so only the exact value "center" passes.
                If Not "center".Equals(justification.Val.InnerText) Then Return False
                hasFooter = True

            Next
        Next

        ' フッターを追加していない場合
        If Not hasFooter Then Return False

        Return True
    End Function

End Class
