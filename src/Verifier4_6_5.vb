' Checks a learner's Word document against an answer document and reports whether a footer task
' was done. VerifyInner fails at once if the work settings turn on separate even and odd headers
' or any section asks for a distinct first page. It then pairs footer parts by position and
' compares each pair in steps: footer, then first table, then first row, then first cell, then
' first content control. VerifyInnerMistake is a separate check that fails whenever the work
' document has any header part. Most comparisons follow one rule: if only one side lacks an
' element, that is a mismatch, and if both lack it, that step passes.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier4_6_5 : Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' Only the work document's settings are read here; the answer document's settings play no
        ' part in these two opening checks.
        Dim workSettings As Settings = Me.WorkDocument.Settings.Base

        'Check the even and odd headers setting are added for the document  
        If workSettings.Elements(Of EvenAndOddHeaders)().Count > 0 Then
            ' Any evenAndOddHeaders element fails the check, whatever its value attribute holds.
            Return False
        End If

        'Check the first page of all sectoin, header and footer have different for each page 
        Dim workTitlePage As TitlePage
        ' Descendants walks the whole body, so it finds section properties inside paragraphs as
        ' well as the final one; a title page setting in any section fails.
        workTitlePage = Me.WorkDocument.Body.Descendants(Of TitlePage)().FirstOrDefault()
        If workTitlePage IsNot Nothing Then
            Return False
        End If

        'Check the footer is added for the document  
        Dim workFooterParts As IEnumerable(Of FooterPart) = Me.WorkDocument.Document.MainDocumentPart.FooterParts
        Dim answerFooterParts As IEnumerable(Of FooterPart) = Me.AnswerDocument.Document.MainDocumentPart.FooterParts
        ' The counts are compared before the loop so that indexing answerFooterParts by i stays in
        ' range; for example, 3 work footers against 2 answer footers return False before any
        ' footer content is looked at.
        If workFooterParts.Count <> answerFooterParts.Count Then
            Return False
        End If

        'Check the All footer page  
        For i As Integer = 0 To workFooterParts.Count - 1
            ' Footers are paired by their position in enumeration order, not by relationship id or
            ' by which section refers to them, so both documents must list their footer parts in
            ' the same order.
            Dim workFooterPart As FooterPart = workFooterParts(i)
            Dim answerFooterPart As FooterPart = answerFooterParts(i)
            If Not IsSameFooter(workFooterPart, answerFooterPart) Then
                Return False
            End If
        Next
        ' Reached only when every footer pair matched; header parts are not examined on this path.
        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' Only the work document is inspected: a count of zero header parts gives True, and any
        ' header part gives False.
        Dim headerparts As IEnumerable(Of HeaderPart) = Me.WorkDocument.Document.MainDocumentPart.HeaderParts
        If (headerparts.Count() <> 0) Then
            Return False
        End If
        Return True
    End Function

    Private Function IsSameFooter(ByVal workFooterPart As FooterPart, ByVal answerFooterPart As FooterPart) As Boolean
        ' Xor is true when exactly one footer part has no Footer root, which is a mismatch; the
        ' next test treats two missing roots as equal and skips the table and paragraph checks.
        If (workFooterPart.Footer Is Nothing Xor answerFooterPart.Footer Is Nothing) Then
            Return False
        End If

        If (workFooterPart.Footer Is Nothing AndAlso answerFooterPart.Footer Is Nothing) Then
            Return True
        End If

        ' Only the first table that is a direct child of the footer is compared; nested tables and
        ' any later tables are ignored.
        Dim workTable As Table = workFooterPart.Footer.Elements(Of Table)().FirstOrDefault()
        Dim answerTable As Table = answerFooterPart.Footer.Elements(Of Table)().FirstOrDefault()
        If (workTable Is Nothing Xor answerTable Is Nothing) Then
            Return False
        End If

        ' When neither footer has a table, the method does not return here but goes on to the
        ' paragraph check.
        If (workTable IsNot Nothing AndAlso answerTable IsNot Nothing) Then
            If Not IsSameTable(workTable, answerTable) Then
                Return False
            End If
        End If

        ' Only the first direct-child paragraph is read, and it is compared further down by its
        ' number of child elements only.
        Dim workParagraph As Paragraph = workFooterPart.Footer.Elements(Of Paragraph)().FirstOrDefault()
        Dim answerParagraph As Paragraph = answerFooterPart.Footer.Elements(Of Paragraph)().FirstOrDefault()
        If (workParagraph Is Nothing Xor answerParagraph Is Nothing) Then
            Return False
        End If

        If (workParagraph IsNot Nothing AndAlso answerParagraph IsNot Nothing) Then
            ' This compares counts alone, not text or formatting; a paragraph with three children
            ' matches any other paragraph with three children.
            If (workParagraph.ChildElements.Count <> answerParagraph.ChildElements.Count) Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Function IsSameTable(ByVal workTable As Table, ByVal answerTable As Table) As Boolean
        ' Properties, grid and first row are checked in that order, and the first difference found
        ' ends the comparison.
        Dim workTableProperties As TableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim answerTableProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()
        If (workTableProperties Is Nothing Xor answerTableProperties Is Nothing) Then
            Return False
        End If

        If (workTableProperties IsNot Nothing AndAlso answerTableProperties IsNot Nothing) Then
            If Not IsSameTableProperties(workTableProperties, answerTableProperties) Then
                Return False
            End If
        End If

        Dim workTableGrid As TableGrid = workTable.Elements(Of TableGrid)().FirstOrDefault()
        Dim answerTableGrid As TableGrid = answerTable.Elements(Of TableGrid)().FirstOrDefault()
        ' The grids are handed straight to IsSameTableGrid, which compares the column count and
        ' then each column's width.
        If Not IsSameTableGrid(workTableGrid, answerTableGrid) Then 'Check the grid column not change width, border etc
            Return False
        End If

        ' Only the first row of each table is compared; rows after it are not examined.
        Dim workTableRow As TableRow = workTable.Elements(Of TableRow)().FirstOrDefault()
        Dim answerTableRow As TableRow = answerTable.Elements(Of TableRow)().FirstOrDefault()
        If (workTableRow Is Nothing Xor answerTableRow Is Nothing) Then
            Return False
        End If

        If (workTableRow IsNot Nothing AndAlso answerTableRow IsNot Nothing) Then
            If Not IsSameTableRow(workTableRow, answerTableRow) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Four groups of table properties are read: width, justification, default cell margins and the
    ''' look settings. Other children of tblPr, such as borders or style, are not read here.
    ''' </summary>
    Private Function IsSameTableProperties(ByVal workTableProperties As TableProperties, ByVal answerTableProperties As TableProperties) As Boolean

        If (workTableProperties.TableWidth Is Nothing Xor answerTableProperties.TableWidth Is Nothing) Then
            Return False
        End If
        If (workTableProperties.TableWidth IsNot Nothing AndAlso answerTableProperties.TableWidth IsNot Nothing) Then
            ' Width and unit type are passed to IsSameVal_OpenXmlSimpleType in two separate calls,
            ' so a matching width value alone is not enough to pass this step.
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Width, answerTableProperties.TableWidth.Width, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Type, answerTableProperties.TableWidth.Type, Nothing) Then
                Return False
            End If
        End If

        'Check TableJustification
        If (workTableProperties.TableJustification Is Nothing Xor answerTableProperties.TableJustification Is Nothing) Then
            Return False
        End If
        If (workTableProperties.TableJustification IsNot Nothing AndAlso answerTableProperties.TableJustification IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableJustification.Val, answerTableProperties.TableJustification.Val, Nothing) Then
                Return False
            End If
        End If

        'Check TableCellMarginDefault
        If (workTableProperties.TableCellMarginDefault Is Nothing Xor answerTableProperties.TableCellMarginDefault Is Nothing) Then
            Return False
        End If
        If (workTableProperties.TableCellMarginDefault IsNot Nothing AndAlso answerTableProperties.TableCellMarginDefault IsNot Nothing) Then
            If Not IsSameTblCellMar(workTableProperties.TableCellMarginDefault, answerTableProperties.TableCellMarginDefault) Then
                Return False
            End If
        End If

        'Check TableLook
        If (workTableProperties.TableLook Is Nothing Xor answerTableProperties.TableLook Is Nothing) Then
            Return False
        End If
        If (workTableProperties.TableLook IsNot Nothing AndAlso answerTableProperties.TableLook IsNot Nothing) Then
            ' The combined Val attribute and each of the six individual look flags are each passed
            ' separately to IsSameVal_OpenXmlSimpleType.
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.Val, answerTableProperties.TableLook.Val, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.FirstRow, answerTableProperties.TableLook.FirstRow, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.LastRow, answerTableProperties.TableLook.LastRow, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.FirstColumn, answerTableProperties.TableLook.FirstColumn, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.LastColumn, answerTableProperties.TableLook.LastColumn, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.NoHorizontalBand, answerTableProperties.TableLook.NoHorizontalBand, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.NoVerticalBand, answerTableProperties.TableLook.NoVerticalBand, Nothing) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Four margin children are compared (top, left, bottom and right), each by width and then by
    ''' type, and the first difference returns False. These four properties are the only ones read,
    ''' so start and end margin elements are not examined.
    ''' </summary>
    Private Function IsSameTblCellMar(ByVal workTableCellMar As TableCellMarginDefault, ByVal answerTableCellMar As TableCellMarginDefault) As Boolean
        ' Check top margin is same
        If (workTableCellMar.TopMargin Is Nothing Xor answerTableCellMar.TopMargin Is Nothing) Then
            Return False
        End If
        If (workTableCellMar.TopMargin IsNot Nothing AndAlso answerTableCellMar.TopMargin IsNot Nothing) Then
            ' Top-margin width and type are each compared; the same width-then-type pattern
            ' repeats for every side below.
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.TopMargin.Width, answerTableCellMar.TopMargin.Width, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.TopMargin.Type, answerTableCellMar.TopMargin.Type, Nothing) Then
                Return False
            End If
        End If

        ' Check left margin is same
        If (workTableCellMar.TableCellLeftMargin Is Nothing Xor answerTableCellMar.TableCellLeftMargin Is Nothing) Then
            Return False
        End If
        If (workTableCellMar.TableCellLeftMargin IsNot Nothing AndAlso answerTableCellMar.TableCellLeftMargin IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.TableCellLeftMargin.Width, answerTableCellMar.TableCellLeftMargin.Width, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.TableCellLeftMargin.Type, answerTableCellMar.TableCellLeftMargin.Type, Nothing) Then
                Return False
            End If
        End If

        ' Check bottom margin is same
        If (workTableCellMar.BottomMargin Is Nothing Xor answerTableCellMar.BottomMargin Is Nothing) Then
            Return False
        End If
        If (workTableCellMar.BottomMargin IsNot Nothing AndAlso answerTableCellMar.BottomMargin IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.BottomMargin.Width, answerTableCellMar.BottomMargin.Width, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.BottomMargin.Type, answerTableCellMar.BottomMargin.Type, Nothing) Then
                Return False
            End If
        End If

        ' Check right margin is same
        If (workTableCellMar.TableCellRightMargin Is Nothing Xor answerTableCellMar.TableCellRightMargin Is Nothing) Then
            Return False
        End If
        If (workTableCellMar.TableCellRightMargin IsNot Nothing AndAlso answerTableCellMar.TableCellRightMargin IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.TableCellRightMargin.Width, answerTableCellMar.TableCellRightMargin.Width, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(workTableCellMar.TableCellRightMargin.Type, answerTableCellMar.TableCellRightMargin.Type, Nothing) Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Function IsSameTableGrid(workTableGrid As TableGrid, answerTableGrid As TableGrid) As Boolean
        ' Only gridCol elements that are direct children of the grid are counted and compared.
        Dim workgridColumns As IEnumerable(Of W.GridColumn) = workTableGrid.Elements(Of GridColumn)()
        Dim answergridColumns As IEnumerable(Of W.GridColumn) = answerTableGrid.Elements(Of GridColumn)()

        'Check the Column count is equals  
        If workgridColumns.Count <> answergridColumns.Count Then
            Return False
        End If

        'Check Column Width is equals 
        For i As Integer = 0 To workgridColumns.Count - 1
            Dim workGridColumn As GridColumn = workgridColumns(i)
            Dim answerGridColumn As GridColumn = answergridColumns(i)
            ' Only each column's width is compared, position by position; the first column is
            ' paired with the first, and so on.
            If Not IsSameVal_OpenXmlSimpleType(workGridColumn.Width, answerGridColumn.Width, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Function IsSameTableRow(ByVal workTableRow As TableRow, ByVal answerTableRow As TableRow) As Boolean
        ' Check the align row center  
        If (workTableRow.TableRowProperties Is Nothing Xor answerTableRow.TableRowProperties Is Nothing) Then
            Return False
        End If

        If (workTableRow.TableRowProperties IsNot Nothing AndAlso answerTableRow.TableRowProperties IsNot Nothing) Then
            ' A justification element missing on both sides passes; one missing on a single side
            ' fails at the Xor test below.
            Dim workTPTableJustification As W.TableJustification = workTableRow.TableRowProperties.Elements(Of W.TableJustification).FirstOrDefault()
            Dim answerTPTableJustification As W.TableJustification = answerTableRow.TableRowProperties.Elements(Of W.TableJustification).FirstOrDefault()
            If (workTPTableJustification Is Nothing Xor answerTPTableJustification Is Nothing) Then
                Return False
            End If
            If (workTPTableJustification IsNot Nothing AndAlso answerTPTableJustification IsNot Nothing) Then
                If Not IsSameVal_OpenXmlSimpleType(workTPTableJustification.Val, answerTPTableJustification.Val, Nothing) Then
                    Return False
                End If
            End If
        End If
        ' Check the align row center end 

        Dim workfirstTableCell As TableCell = workTableRow.Elements(Of TableCell)().FirstOrDefault()
        Dim answerFirstTableCell As TableCell = answerTableRow.Elements(Of TableCell)().FirstOrDefault()

        'Check the Cell 
        If (workfirstTableCell Is Nothing Xor answerFirstTableCell Is Nothing) Then
            Return False
        End If

        ' Two rows without any cells count as equal, and the content-control checks below are
        ' skipped.
        If (workfirstTableCell Is Nothing AndAlso answerFirstTableCell Is Nothing) Then
            Return True
        End If

        ' Only a block-level content control that sits directly in the first cell is read.
        Dim workFirstSdtBlock As SdtBlock = workfirstTableCell.Elements(Of SdtBlock)().FirstOrDefault()
        Dim answerFirstSdtBlock As SdtBlock = answerFirstTableCell.Elements(Of SdtBlock)().FirstOrDefault()
        If (workFirstSdtBlock Is Nothing Xor answerFirstSdtBlock Is Nothing) Then
            Return False
        End If

        'check the controls  
        If Not IsSameSdtBlock(workFirstSdtBlock, answerFirstSdtBlock) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares control formatting (caps, colour and alias) and then the control's text, returning
    ''' at the first difference found.
    ''' </summary>
    Private Function IsSameSdtBlock(ByVal workSdtBlock As SdtBlock, ByVal answerSdtBlock As SdtBlock) As Boolean

        Dim workSdtProperties As SdtProperties = workSdtBlock.SdtProperties
        Dim answerSdtProperties As SdtProperties = answerSdtBlock.SdtProperties
        'Check the control formatting 
        If (workSdtProperties Is Nothing Xor answerSdtProperties Is Nothing) Then
            Return False
        End If

        ' When neither control has sdtPr, the method returns True at once, so the text in the
        ' content block is not compared.
        If (workSdtProperties Is Nothing AndAlso answerSdtProperties Is Nothing) Then
            Return True
        End If

        'Check the Caps setting 
        Dim workRunProperties As RunProperties = workSdtProperties.Elements(Of RunProperties).FirstOrDefault()
        Dim answerRunProperties As RunProperties = answerSdtProperties.Elements(Of RunProperties).FirstOrDefault()
        ' Caps is checked only for presence, not for its value. The null-conditional operator
        ' makes a missing rPr count the same as a missing caps element.
        If (workRunProperties?.Caps Is Nothing Xor answerRunProperties?.Caps Is Nothing) Then
            Return False
        End If

        'Check the Color  
        If Not IsSameVal_OpenXmlSimpleType(workRunProperties?.Color?.ThemeColor, answerRunProperties?.Color?.ThemeColor, Nothing) Then
            Return False
        ElseIf Not IsSameVal_OpenXmlSimpleType(workRunProperties?.Color?.Val, answerRunProperties?.Color?.Val, Nothing) Then
            Return False
        End If

        'Check the Alias   
        Dim workAlias As SdtAlias = workSdtProperties.Elements(Of SdtAlias)().FirstOrDefault()
        Dim answerAlias As SdtAlias = answerSdtProperties.Elements(Of SdtAlias)().FirstOrDefault()
        If (workAlias Is Nothing Xor answerAlias Is Nothing) Then
            Return False
        End If

        If (workAlias IsNot Nothing AndAlso answerAlias IsNot Nothing) Then
            If Not IsSameVal_OpenXmlSimpleType(workAlias.Val, answerAlias.Val, Nothing) Then
                Return False
            End If
        End If

        Dim workSdtContentBlock As SdtContentBlock = workSdtBlock.SdtContentBlock
        Dim answerSdtContentBlock As SdtContentBlock = answerSdtBlock.SdtContentBlock

        'Check the control text  
        If (workSdtContentBlock Is Nothing Xor answerSdtContentBlock Is Nothing) Then
            Return False
        End If

        ' Two controls that both lack a content block count as equal.
        If (workSdtContentBlock Is Nothing AndAlso answerSdtContentBlock Is Nothing) Then
            Return True
        End If

        ' InnerText joins all text found below the content block. String.Equals is ordinal and
        ' case-sensitive, so "Page 1" against "page 1" fails.
        If Not workSdtContentBlock.InnerText.Equals(answerSdtContentBlock.InnerText) Then
            Return False
        End If

        Return True
    End Function

End Class
