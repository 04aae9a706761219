' Finds the drawing named by GroupName in both documents. Passes when its alternative-text
' description and title match the answer's, as judged by IsSameVal_OpenXmlSimpleType.
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const GroupName As String = "グループ化 47"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workDrawing = GetDrawingByName(Me.WorkDocument, GroupName)
        Dim answerDrawing = GetDrawingByName(Me.AnswerDocument, GroupName)

        If workDrawing Is Nothing Then Return False

        ' Only the first DocProperties under each drawing is read, which is the same element
        ' GetDrawingByName matched on.
        Dim workDocProperties As DocProperties = workDrawing.Descendants(Of DocProperties)().FirstOrDefault()
        Dim answerDocProperties As DocProperties = answerDrawing.Descendants(Of DocProperties)().FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(workDocProperties.Description, answerDocProperties.Description, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workDocProperties.Title, answerDocProperties.Title, Nothing) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Scans every Drawing in the main document in document order and returns the first whose first
    ''' DocProperties Name equals drawingName exactly (case-sensitive). Drawings without
    ''' DocProperties are skipped, and Nothing is returned when no drawing matches.
    ''' </summary>
    Public Function GetDrawingByName(document As WordprocessingDocument, drawingName As String) As Drawing
        Dim drawingList = document.Document.MainDocumentPart.Document.Descendants(Of Drawing)()

        Dim drawing As Drawing = Nothing
        For Each d In drawingList
            Dim docProperties As DocProperties = d.Descendants(Of DocProperties)().FirstOrDefault()
            If docProperties Is Nothing Then
                Continue For
            End If
            If drawingName.Equals(CStr(docProperties.Name)) Then
                drawing = d
                Exit For
            End If
        Next
        Return drawing
    End Function
End Class
