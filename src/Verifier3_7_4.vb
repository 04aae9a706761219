' Compares the picture in the first run of the first paragraph with its counterpart in the answer
' document. The work run must hold exactly one Drawing. The picture's non-visual name and the
' reflection effect in that drawing's first effect list must then equal the answer's, attribute by
' attribute, through IsSameVal_OpenXmlSimpleType. The answer document is expected to have the same
' run, picture and effect list in its first paragraph.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_7_4
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean

        ' Paragraphs(0) is the first paragraph listed by the wrapper, and Source yields the
        ' underlying Open XML paragraph that is searched.
        Dim paraWrapper As WordprocessingDocument.ParagraphWrapper =
            WorkDocument.Paragraphs(0)

        Dim targetPara As Paragraph = paraWrapper.Source
        Dim workRun As Run = targetPara.Elements(Of Run)().FirstOrDefault()
        If workRun Is Nothing Then
            Return False
        End If

        Dim drawings As IEnumerable(Of Drawing) =
            workRun.Elements(Of Drawing)()
        ' A run with no drawing or with two drawings fails, so the picture must be alone in the
        ' first run.
        If drawings.Count <> 1 Then
            Return False
        End If
        Dim workDrawing As Drawing = drawings(0)


        Dim paraWrapperA As WordprocessingDocument.ParagraphWrapper =
            AnswerDocument.Paragraphs(0)
        Dim targetParaA As Paragraph = paraWrapperA.Source
        Dim answerRun As Run = targetParaA.Elements(Of Run)().FirstOrDefault()
        Dim answerDrawing As Drawing = answerRun.Elements(Of Drawing).FirstOrDefault


        ' pic:cNvPr carries the picture's name, and comparing it with the answer's requires the
        ' same picture name, not just the same effect.
        Dim workNVDP As DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties =
            workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties)().FirstOrDefault
        Dim answerNVDP As DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties =
            answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties)().FirstOrDefault
        If workNVDP Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workNVDP.Name, answerNVDP.Name, Nothing) Then
            Return False
        End If


        ' Descendants returns the first effect list in document order anywhere in the drawing, and
        ' the reflection must be a direct child of that list.
        Dim workEL As DocumentFormat.OpenXml.Drawing.EffectList =
            workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.EffectList).FirstOrDefault
        Dim answerEL As DocumentFormat.OpenXml.Drawing.EffectList =
            answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.EffectList).FirstOrDefault
        If workEL Is Nothing Then
            Return False
        End If
        Dim workReflection As DocumentFormat.OpenXml.Drawing.Reflection =
            workEL.Elements(Of DocumentFormat.OpenXml.Drawing.Reflection).FirstOrDefault
        Dim answerReflection As DocumentFormat.OpenXml.Drawing.Reflection =
            answerEL.Elements(Of DocumentFormat.OpenXml.Drawing.Reflection).FirstOrDefault
        If workReflection Is Nothing Then
            Return False
        End If

        ' All eight reflection attributes compared from here on must match the answer's; one
        ' differing value, such as the blur radius, fails the check.
        If Not IsSameVal_OpenXmlSimpleType(workReflection.Alignment, answerReflection.Alignment, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.BlurRadius, answerReflection.BlurRadius, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.Direction, answerReflection.Direction, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.EndAlpha, answerReflection.EndAlpha, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.EndPosition, answerReflection.EndPosition, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.RotateWithShape, answerReflection.RotateWithShape, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.StartOpacity, answerReflection.StartOpacity, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workReflection.StartPosition, answerReflection.StartPosition, Nothing) Then
            Return False
        End If
        Return True
    End Function
End Class
