' Compares the outline of the shape named スクロール: 横 22 between the work and answer documents.
' GetDrawingbyName finds each document's drawing by its DocProperties name. VerifyInner then takes
' the first Outline under each drawing and requires the same width. From a SolidFill directly
' under that outline it also requires the same RGB hex value. A missing shape, outline or RGB fill
' in the work document fails the check.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_5_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetDrawingText As String = "スクロール: 横 22"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workDocumentTargetDrawing As Wordprocessing.Drawing = GetDrawingbyName(WorkDocument, TargetDrawingText)
        Dim answerDocumentTargetDrawing As Wordprocessing.Drawing = GetDrawingbyName(AnswerDocument, TargetDrawingText)
        If workDocumentTargetDrawing Is Nothing Then
            Return False
        End If

        Dim workDocumentDrawingOutLine As DocumentFormat.OpenXml.Drawing.Outline = workDocumentTargetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Outline)().FirstOrDefault
        Dim answerDocumentDrawingOutLine As DocumentFormat.OpenXml.Drawing.Outline = answerDocumentTargetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Outline)().FirstOrDefault

        '図形の枠線の太さ
        If workDocumentDrawingOutLine Is Nothing Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workDocumentDrawingOutLine.Width, answerDocumentDrawingOutLine.Width, Nothing) Then
            Return False
        End If

        '図形の枠線の色
        Dim workSolidFill As DocumentFormat.OpenXml.Drawing.SolidFill = workDocumentDrawingOutLine.Elements(Of DocumentFormat.OpenXml.Drawing.SolidFill).FirstOrDefault
        Dim answerSolidFill As DocumentFormat.OpenXml.Drawing.SolidFill = answerDocumentDrawingOutLine.Elements(Of DocumentFormat.OpenXml.Drawing.SolidFill).FirstOrDefault
        'workSolidFill.RgbColorModelHexがnullではないこと
        If workSolidFill Is Nothing OrElse workSolidFill.RgbColorModelHex Is Nothing Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workSolidFill.RgbColorModelHex.Val, answerSolidFill.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If

        Return True
    End Function

    Public Function GetDrawingbyName(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, ByVal name As String) As Wordprocessing.Drawing
        ' Searched in document order; drawings without DocProperties are skipped, the first exact,
        ' case-sensitive name match wins, and Nothing is returned when none matches.
        Dim drawings As IEnumerable(Of Wordprocessing.Drawing) = document.Body.Descendants(Of Wordprocessing.Drawing)

        Dim rtnDrawing As Wordprocessing.Drawing = Nothing
        For Each item In drawings
            Dim docProperty As DocProperties = item.Descendants(Of DocProperties).FirstOrDefault
            If docProperty Is Nothing Then
                Continue For
            End If

            If name.Equals(CStr(docProperty.Name)) Then
                rtnDrawing = item
                Exit For
            End If
        Next
        Return rtnDrawing
    End Function
End Class
