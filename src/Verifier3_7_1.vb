' Checks for a cover page at the top of the body. The first child must be a block content control
' from the "Cover Pages" gallery, and its first drawing extent must have fixed dimensions. A
' graphic inside it, picked by its own size, must hold no content control still showing
' placeholder text. Sizes are DrawingML EMU values compared by IsSameVal_OpenXmlSimpleType, with
' 20000 as its last argument.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing

Public Class Verifier3_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim workControl As SdtBlock =
            WorkDocument.Body.Elements(Of SdtBlock).FirstOrDefault
        If workControl Is Nothing Then
            Return False
        End If
        '先頭にあるかどうか
        Dim idx As Integer =
            WorkDocument.Body.ChildElements.IndexOf(workControl)
        ' Elements reads only the body's direct children, and index 0 then requires this control
        ' to come before every paragraph and table.
        If idx <> 0 Then
            Return False
        End If

        Dim workProp As SdtProperties =
            workControl.Elements(Of SdtProperties).FirstOrDefault
        If Not "Cover Pages".Equals(workProp.Descendants(Of DocPartGallery).FirstOrDefault.Val.Value) Then
            Return False
        End If
        ' Only the presence of DocPartUnique is tested; its value is not read.
        If workProp.Descendants(Of DocPartUnique).FirstOrDefault Is Nothing Then
            Return False
        End If

        Dim workExtent As Extent =
            workControl.Descendants(Of Extent).FirstOrDefault

        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int64Value)(workExtent.Cx, New DocumentFormat.OpenXml.Int64Value(6858000L), 20000) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int64Value)(workExtent.Cy, New DocumentFormat.OpenXml.Int64Value(7068185L), 20000) Then
            Return False
        End If

        ' The graphic is chosen by the size in its a:ext element rather than by position: the
        ' first graphic data whose extents match 5753100 by 146304 is the one checked.
        Dim workGraphicData As DocumentFormat.OpenXml.Drawing.GraphicData =
            workControl.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData).FirstOrDefault(Function(gd)
                                                                     Dim extents As DocumentFormat.OpenXml.Drawing.Extents = gd.Descendants(Of DocumentFormat.OpenXml.Drawing.Extents).FirstOrDefault(Function(e) IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int64Value)(e.Cx, New DocumentFormat.OpenXml.Int64Value(5753100L), 20000) AndAlso
                                                                                                                                    IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.Int64Value)(e.Cy, New DocumentFormat.OpenXml.Int64Value(146304L), 20000))

                                                                     Return extents IsNot Nothing
                                                                     End Function)
        If workGraphicData Is Nothing Then
            Return False
        End If


        'ShowingPlaceholderが存在する
        If workGraphicData.Descendants(Of ShowingPlaceholder).Count > 0 Then
            ' ShowingPlaceholder marks a content control that still displays its placeholder, so
            ' finding one inside the chosen graphic fails the check.
            Return False
        End If
        Return True
    End Function

End Class
