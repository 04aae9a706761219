' Compares the table style of the first table in the work document with that of the first table in
' the answer, using IsSameVal_OpenXmlLeafElement. A work document with no table fails, and so does
' one whose first table has no TableStyle element.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier1_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        If WorkDocument.GetTables().Count = 0 Then Return False

        Dim workTable = WorkDocument.GetTables().FirstOrDefault
        Dim answerTable = AnswerDocument.GetTables().FirstOrDefault

        Dim workStyles = workTable.Descendants(Of TableStyle)
        If workStyles Is Nothing OrElse workStyles.Count = 0 Then Return False

        Dim workTableStyle = workStyles.FirstOrDefault
        Dim answerStyles = answerTable.Descendants(Of TableStyle)
        Dim answerTableStyle = answerStyles.FirstOrDefault

        If Not IsSameVal_OpenXmlLeafElement(workTableStyle, answerTableStyle) Then Return False
        Return True

    End Function

End Class
