' Checks that every header of the worked document holding a content-control block carries a
' watermark shape with fixed placement, half opacity, one of two accepted texts and a set font.
' VerifyInner keeps the header parts with any SdtBlock descendant. It then walks each one down a
' single chain: first SdtBlock child, its content, first paragraph, first run, first VML picture
' and first shape. Any missing link or failed test returns False at once, so one bad header fails
' the whole check. The answer document is not consulted.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Vml

Public Class Verifier2_3_4
    Inherits AbstractWordprocessingDocumentVerifier

#Region "Objects"

    Protected Overrides Function VerifyInner() As Boolean
        ' The filter looks at all descendants, but the walk below reads only direct children, so a
        ' header whose block sits deeper is kept here and then fails at the next check.
        Dim workHeaderPartList As IEnumerable(Of HeaderPart) = WorkDocument.Document.MainDocumentPart.HeaderParts.Where(Function(t) t.Header.Descendants(Of SdtBlock).FirstOrDefault IsNot Nothing)
        ' Having no qualifying header at all is a failure.
        If workHeaderPartList.Count = 0 Then
            Return False
        Else
            For Each workHeaderPart As HeaderPart In workHeaderPartList
                Dim workHeader As Header = workHeaderPart.Header
                Dim workSdtBlock As SdtBlock = workHeader.Elements(Of SdtBlock).FirstOrDefault
                If workSdtBlock Is Nothing Then
                    Return False
                End If

                Dim workSdtContentBlock As SdtContentBlock = workSdtBlock.SdtContentBlock
                If workSdtContentBlock Is Nothing Then
                    Return False
                End If

                Dim workParagraph As Paragraph = workSdtContentBlock.Elements(Of Paragraph).FirstOrDefault
                If workParagraph Is Nothing Then
                    Return False
                End If

                Dim workRun As Run = workParagraph.Elements(Of Run).FirstOrDefault
                If workRun Is Nothing Then
                    Return False
                End If

                Dim workPicture As Picture = workRun.Elements(Of Picture).FirstOrDefault
                If workPicture Is Nothing Then
                    Return False
                End If

                Dim workShape As Shape = workPicture.Elements(Of Shape).FirstOrDefault
                If workShape Is Nothing Then
                    Return False
                End If

                ' Style tests are substring matches on the raw style text, so the order of
                ' declarations and any extra declarations do not matter.
                Dim shapeStyleInnerText As String = workShape.Style.InnerText
                If Not shapeStyleInnerText.Contains(ShapeStylePositionH) Then
                    Return False
                End If

                If Not shapeStyleInnerText.Contains(ShapeStylePositionHRel) Then
                    Return False
                End If

                If Not shapeStyleInnerText.Contains(ShapeStylePositionV) Then
                    Return False
                End If

                If Not shapeStyleInnerText.Contains(ShapeStylePositionVRel) Then
                    Return False
                End If

                If Not shapeStyleInnerText.Contains(ShapeStyleRotation) Then
                    Return False
                End If

                Dim workFill As Fill = workShape.Elements(Of Fill).FirstOrDefault
                If workFill Is Nothing Then
                    Return False
                End If

                ' A fill without an opacity attribute gives Nothing here, which never equals ".5",
                ' so that case fails. Because the comparison is on the literal text, "0.5" also
                ' fails.
                Dim fillOpacityInnerText As String = workFill.Opacity?.InnerText
                If ".5" <> fillOpacityInnerText Then
                    Return False
                End If

                Dim workTextPath As TextPath = workShape.Elements(Of TextPath).FirstOrDefault
                If workTextPath Is Nothing Then
                    Return False
                End If

                Dim textPathInnerText As String = workTextPath.String.InnerText
                ' The text path must equal one of the two accepted strings exactly, with no
                ' trimming.
                If Not (TargetText = textPathInnerText Or TargetText2 = textPathInnerText) Then
                    Return False
                End If

                Dim textPathStyleInnerText As String = workTextPath.Style.InnerText
                If Not textPathStyleInnerText.Contains(TextPathStyleFontFamily) Then
                    Return False
                End If

                If Not textPathStyleInnerText.Contains(TextPathStyleFontSize) Then
                    Return False
                End If
            Next

            Return True
        End If


    End Function

    Private Const TargetText As String = "社外秘"
    Private Const TargetText2 As String = "極秘"

    ''' <summary>
    ''' Fragments that must each appear somewhere in the shape's style attribute.
    ''' </summary>
    Private ShapeStylePositionH As String = "mso-position-horizontal:center"
    Private ShapeStylePositionHRel As String = "mso-position-horizontal-relative:margin"
    Private ShapeStylePositionV As String = "mso-position-vertical:center"
    Private ShapeStylePositionVRel As String = "mso-position-vertical-relative:margin"
    Private ShapeStyleRotation As String = "rotation:315"

    Private Const TextPathStyleFontFamily As String = "font-family:""ＭＳ 明朝"""
    Private Const TextPathStyleFontSize As String = "font-size:1pt"

#End Region

End Class
