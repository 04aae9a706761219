' Checks a picture glow task. It finds the picture whose non-visual name equals FileName in both
' documents, climbs to its enclosing Word drawing and compares the first glow effect inside it.
' The glow radius, the scheme colour value and its saturation modulation and alpha modifiers must
' all match the answer. Each step on the work side returns False when its element is missing.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports WordDrawing = DocumentFormat.OpenXml.Wordprocessing.Drawing

Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 模擬試験(1) Word : 問題1-2-4
''' </summary>
Public Class Verifier1_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "じょうろ.png"

    ''' <see cref="AbstractVerifier.VerifyInner()"/>
    Protected Overrides Function VerifyInner() As Boolean
        ' Searches the whole body, so the picture may sit in any paragraph, and only the first
        ' match is used.
        Dim pictureNvPrs = WorkDocument.Body.Descendants(Of Pictures.NonVisualDrawingProperties) _
            .Where(Function(nvpr) FileName.Equals(CStr(nvpr.Name)))
        Dim workPictureNvPr = pictureNvPrs.FirstOrDefault
        If workPictureNvPr Is Nothing Then
            Return False
        End If

        pictureNvPrs = AnswerDocument.Body.Descendants(Of Pictures.NonVisualDrawingProperties) _
            .Where(Function(nvpr) FileName.Equals(CStr(nvpr.Name)))
        Dim answerPictureNvPr = pictureNvPrs.FirstOrDefault
        If Not IsSameVal_OpenXmlSimpleType(workPictureNvPr.Name, answerPictureNvPr.Name) Then
            Return False
        End If

        ' The nearest enclosing drawing limits the effect search so that effects belonging to
        ' another picture are not picked up.
        Dim workDrawing = workPictureNvPr.Ancestors(Of WordDrawing).FirstOrDefault
        If workDrawing Is Nothing Then
            Return False
        End If
        Dim answerDrawing = answerPictureNvPr.Ancestors(Of WordDrawing).FirstOrDefault

        Dim workEffectList = workDrawing.Descendants(Of EffectList).FirstOrDefault

        If workEffectList Is Nothing Then
            Return False
        End If
        Dim answerEffectList = answerDrawing.Descendants(Of EffectList).FirstOrDefault

        ' Only a glow that is a direct child of the effect list counts.
        Dim workGlow = workEffectList.Elements(Of Glow).FirstOrDefault

        If workGlow Is Nothing Then
            Return False
        End If
        Dim answerGlow = answerEffectList.Elements(Of Glow).FirstOrDefault

        ' Glow のRadius が異なる場合はNG
        If Not IsSameVal_OpenXmlSimpleType(workGlow.Radius, answerGlow.Radius) Then
            Return False
        End If

        ' Glow のSchemeColor が異なる場合はNG
        If Not IsSameVal_OpenXmlSimpleType(workGlow.SchemeColor.Val, answerGlow.SchemeColor.Val) Then
            Return False
        End If

        ' Glow のSaturationModulation が異なる場合はNG
        If Not IsSameVal_OpenXmlLeafElement( _
            workGlow.SchemeColor.Elements(Of SaturationModulation).FirstOrDefault, _
            answerGlow.SchemeColor.Elements(Of SaturationModulation).FirstOrDefault) Then

            Return False
        End If

        ' Glow のAlpha が異なる場合はNG
        If Not IsSameVal_OpenXmlLeafElement( _
            workGlow.SchemeColor.Elements(Of Alpha).FirstOrDefault, _
            answerGlow.SchemeColor.Elements(Of Alpha).FirstOrDefault) Then

            Return False
        End If

        ' Reaching this point means the glow matches on radius, colour value and both colour
        ' modifiers.
        Return True
    End Function

End Class
