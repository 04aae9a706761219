' Verifies a grouped text box drawing that is found by the text it contains. VerifyInner runs the
' checks in order: the drawing must come after a page-break paragraph, be positioned like the
' answer's, and have a group whose child count, transform and text box content match.
' GetDrawingByParagraphText finds the drawing in both documents. IsSamePosition,
' IsSameGroupShapeProperties (through IsSameTransformGroup) and IsSameTextBoxContent then compare
' the parts and return False at the first difference. Most helpers treat an element missing from
' one document as a mismatch and missing from both as a match.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingGroup
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "4月1日オープン"

    Protected Overrides Function VerifyInner() As Boolean
        ' Both documents are searched with the same text, so the work and answer drawings paired
        ' here are the ones holding TargetText.
        Dim workDrawing = GetDrawingByParagraphText(WorkDocument, TargetText)
        Dim answerDrawing = GetDrawingByParagraphText(AnswerDocument, TargetText)
        If workDrawing Is Nothing Then
            Return False
        End If

        ' The paragraph that encloses the drawing gives the drawing's place in body order for the
        ' page-break test below.
        Dim workTargetP = workDrawing.Ancestors(Of Paragraph)().FirstOrDefault()
        ' Selects the first body paragraph whose first Break is a page break. A paragraph whose
        ' first break has another type is passed over even if it holds a page break later.
        Dim workPageBreakP = WorkDocument.Body.Descendants(Of Paragraph)().FirstOrDefault(
            Function(p) p.Descendants(Of Break)().FirstOrDefault() IsNot Nothing _
                AndAlso p.Descendants(Of Break)().FirstOrDefault().Type IsNot Nothing _
                AndAlso p.Descendants(Of Break)().FirstOrDefault().Type.Value.Equals(BreakValues.Page))
        Dim workTargetPIndex = WorkDocument.GetParagraphs().IndexOf(workTargetP)
        Dim workPageBreakPIndex = WorkDocument.GetParagraphs().IndexOf(workPageBreakP)
        ' The page break must come strictly before the drawing's paragraph. For example, a break
        ' at index 3 with the drawing at 5 passes, while both at 5, meaning the same paragraph,
        ' fails.
        If workPageBreakP Is Nothing OrElse workPageBreakPIndex >= workTargetPIndex Then
            Return False
        End If

        If Not IsSamePosition(workDrawing, answerDrawing) Then
            Return False
        End If

        ' The group lives inside the drawing's GraphicData, so each document's first GraphicData
        ' is taken to reach it.
        Dim workGraphicData = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault()
        Dim answerGraphicData = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData)().FirstOrDefault()

        Dim workWdGrp = workGraphicData.Elements(Of WordprocessingGroup)().FirstOrDefault()
        Dim answerWdGrp = answerGraphicData.Elements(Of WordprocessingGroup)().FirstOrDefault()
        If workWdGrp Is Nothing Then
            Return False
        End If
        ' All direct children of the group are counted, so any extra or missing shape or property
        ' element in the work group fails the check.
        If workWdGrp.ChildElements.Count <> answerWdGrp.ChildElements.Count Then
            Return False
        End If
        If Not IsSameGroupShapeProperties(workWdGrp.GroupShapeProperties, answerWdGrp.GroupShapeProperties) Then
            Return False
        End If

        ' The first TextBoxContent anywhere inside the group is compared, whichever grouped shape
        ' holds it.
        Dim workTxBxContent = workWdGrp.Descendants(Of TextBoxContent)().FirstOrDefault()
        Dim answerTxBxContent = answerWdGrp.Descendants(Of TextBoxContent)().FirstOrDefault()
        If Not IsSameTextBoxContent(workTxBxContent, answerTxBxContent) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks every Drawing in the main document part in document order and returns the first one
    ''' whose paragraphs' text contains text. If text is Nothing or no drawing matches, it returns
    ''' Nothing.
    ''' </summary>
    Private Function GetDrawingByParagraphText(document As WordprocessingDocument, text As String) As Wordprocessing.Drawing

        If text Is Nothing Then
            Return Nothing
        End If

        Dim drawings = document.Document.MainDocumentPart.Document.Descendants(Of Wordprocessing.Drawing)()

        For Each drawing In drawings
            ' A new builder is made for each drawing so text from earlier drawings cannot take
            ' part in a later match.
            Dim txbxContentText = New System.Text.StringBuilder
            Dim paragraphs = drawing.Descendants(Of Paragraph)()
            For Each p In paragraphs
                ' Paragraph texts are joined with no separator, so a match may span paragraphs.
                ' For example, paragraphs "AB" and "CD" give "ABCD", which contains "BC".
                txbxContentText.Append(p.InnerText)
            Next

            If txbxContentText.ToString().Contains(text) Then
                Return drawing
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Compares anchoring. SimplePosition is compared only when both drawings have one, while
    ''' HorizontalPosition is required in the work drawing and is compared by its RelativeFrom
    ''' attribute and HorizontalAlignment child.
    ''' </summary>
    Private Function IsSamePosition(
            workDrawing As Wordprocessing.Drawing,
            answerDrawing As Wordprocessing.Drawing) As Boolean

        Dim workSimplePos = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.SimplePosition)().FirstOrDefault()
        Dim answerSimplePos = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.SimplePosition)().FirstOrDefault()
        ' Xor is True when exactly one side is missing, which counts as a mismatch. Both missing
        ' falls through to the horizontal check.
        If (workSimplePos Is Nothing) Xor (answerSimplePos Is Nothing) Then
            Return False
        End If
        If workSimplePos IsNot Nothing AndAlso answerSimplePos IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workSimplePos.X, answerSimplePos.X, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workSimplePos.Y, answerSimplePos.Y, Nothing) Then
                Return False
            End If
        End If

        Dim workHorizonPos = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition)().FirstOrDefault()
        If workHorizonPos Is Nothing Then
            Return False
        End If
        Dim answerHorizonPos = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition)().FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(workHorizonPos.RelativeFrom, answerHorizonPos.RelativeFrom, Nothing) Then
            Return False
        End If
        ' HorizontalAlignment is a child element carrying text rather than an attribute, hence the
        ' leaf-element comparator.
        If Not IsSameVal_OpenXmlLeafElement(workHorizonPos.HorizontalAlignment, answerHorizonPos.HorizontalAlignment) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Of the group shape properties, only the TransformGroup is compared.
    ''' </summary>
    Private Function IsSameGroupShapeProperties(
            workGrpSpPr As GroupShapeProperties,
            answerGrpSpPr As GroupShapeProperties) As Boolean

        If (workGrpSpPr Is Nothing) Xor (answerGrpSpPr Is Nothing) Then
            Return False
        End If
        If workGrpSpPr Is Nothing AndAlso answerGrpSpPr Is Nothing Then
            Return True
        End If

        Dim workXfrm = workGrpSpPr.TransformGroup
        Dim answerXfrm = answerGrpSpPr.TransformGroup
        If Not IsSameTransformGroup(workXfrm, answerXfrm) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the four parts of a group transform: Offset, Extents, ChildOffset and ChildExtents.
    ''' Each part uses the same rule, where present in one document only is a mismatch and absent
    ''' from both is skipped. Present parts are compared coordinate by coordinate.
    ''' </summary>
    Private Function IsSameTransformGroup(
            workXfrm As DocumentFormat.OpenXml.Drawing.TransformGroup,
            answerXfrm As DocumentFormat.OpenXml.Drawing.TransformGroup) As Boolean

        If (workXfrm Is Nothing) Xor (answerXfrm Is Nothing) Then
            Return False
        End If
        If workXfrm Is Nothing AndAlso answerXfrm Is Nothing Then
            Return True
        End If

        If (workXfrm.Offset Is Nothing) Xor (answerXfrm.Offset Is Nothing) Then
            Return False
        End If
        If workXfrm.Offset IsNot Nothing AndAlso answerXfrm.Offset IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.Offset.X, answerXfrm.Offset.X, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.Offset.Y, answerXfrm.Offset.Y, Nothing) Then
                Return False
            End If
        End If

        ' Extents carry the group's outer size as Cx and Cy, compared after the offset.
        If (workXfrm.Extents Is Nothing) Xor (answerXfrm.Extents Is Nothing) Then
            Return False
        End If
        If workXfrm.Extents IsNot Nothing AndAlso answerXfrm.Extents IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.Extents.Cx, answerXfrm.Extents.Cx, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.Extents.Cy, answerXfrm.Extents.Cy, Nothing) Then
                Return False
            End If
        End If

        ' ChildOffset and ChildExtents describe the coordinate space of the group's children, so a
        ' regrouped or resized set of shapes can differ here even when the outer size matches.
        If (workXfrm.ChildOffset Is Nothing) Xor (answerXfrm.ChildOffset Is Nothing) Then
            Return False
        End If
        If workXfrm.ChildOffset IsNot Nothing AndAlso answerXfrm.ChildOffset IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.ChildOffset.X, answerXfrm.ChildOffset.X, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.ChildOffset.Y, answerXfrm.ChildOffset.Y, Nothing) Then
                Return False
            End If
        End If

        If (workXfrm.ChildExtents Is Nothing) Xor (answerXfrm.ChildExtents Is Nothing) Then
            Return False
        End If
        If workXfrm.ChildExtents IsNot Nothing AndAlso answerXfrm.ChildExtents IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.ChildExtents.Cx, answerXfrm.ChildExtents.Cx, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workXfrm.ChildExtents.Cy, answerXfrm.ChildExtents.Cy, Nothing) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the text box contents by the number of meaningful child elements, then the text of
    ''' the first paragraph and of the first block content control.
    ''' </summary>
    Private Function IsSameTextBoxContent(
            workTxBxContent As TextBoxContent,
            answerTxBxContent As TextBoxContent) As Boolean

        If (workTxBxContent Is Nothing) Xor (answerTxBxContent Is Nothing) Then
            Return False
        End If
        If workTxBxContent Is Nothing AndAlso answerTxBxContent Is Nothing Then
            Return True
        End If

        ' Bookmark markers are left out of the count so that bookmarks present in only one
        ' document do not cause a mismatch. For example, Paragraph, BookmarkStart, SdtBlock and
        ' BookmarkEnd count as 2.
        Dim workChildCount = workTxBxContent.ChildElements.Where(Function(c) TypeOf c IsNot BookmarkEnd AndAlso TypeOf c IsNot BookmarkStart).Count()
        Dim answerChildCount = answerTxBxContent.ChildElements.Where(Function(c) TypeOf c IsNot BookmarkEnd AndAlso TypeOf c IsNot BookmarkStart).Count()
        If workChildCount <> answerChildCount Then
            Return False
        End If

        ' The work text box must start with a direct child paragraph, and its InnerText must equal
        ' the answer's exactly, including case and spacing.
        Dim workP = workTxBxContent.Elements(Of Paragraph).FirstOrDefault()
        If workP Is Nothing Then
            Return False
        End If
        Dim answerP = answerTxBxContent.Elements(Of Paragraph).FirstOrDefault()
        If Not workP.InnerText.Equals(answerP.InnerText) Then
            Return False
        End If

        ' The work text box must also hold a block-level content control, whose whole InnerText is
        ' compared with the answer's.
        Dim workSdt = workTxBxContent.Elements(Of SdtBlock).FirstOrDefault()
        If workSdt Is Nothing Then
            Return False
        End If
        Dim answerSdt = answerTxBxContent.Elements(Of SdtBlock).FirstOrDefault()
        If Not workSdt.InnerText.Equals(answerSdt.InnerText) Then
            Return False
        End If

        Return True
    End Function

End Class
