' Passes when the work document's section properties contain a TitlePage element, which turns on a
' distinct first-page header and footer; the answer document is not consulted.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_7_4
	Inherits AbstractWordprocessingDocumentVerifier

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSectionProps As SectionProperties = WorkDocument.GetSectionProperties()
		Dim workTitlePage As TitlePage = workSectionProps.Elements(Of TitlePage).FirstOrDefault

		If workTitlePage Is Nothing Then
			Return False
		End If

		Return True
	End Function

End Class
