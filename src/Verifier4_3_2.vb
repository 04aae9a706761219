' Checks the table that directly follows a given paragraph in the work document. It must use the
' target table style and have a first cell holding the month text. At most one paragraph may come
' between the table and the body's final section properties.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "毎年11月の第3木曜日がボジョレーヌーボーの解禁日と決められています。"
    Private Const TargetStyleName As String = "カレンダー 2"
    Private Const November As String = "11月"
    ''' <summary>
    ''' Both spellings of the first-cell text, with and without a space, are accepted.
    ''' </summary>
    Private Const NovemberWithSpace As String = "11 月"

    Public Sub New()

    End Sub

    Protected Overloads Overrides Function VerifyInner() As Boolean
        Dim targetTitle As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim targetTitleIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(targetTitle)
        ' The table must be the very next body child after the paragraph, so any element in
        ' between fails the TypeOf check.
        Dim targetTable As OpenXmlElement = WorkDocument.Body.ChildElements(targetTitleIndex + 1)
        If Not TypeOf targetTable Is Table Then
            Return False
        End If

        Dim workTable As Table = DirectCast(targetTable, Table)
        Dim tableProperty As TableProperties = workTable.Elements(Of TableProperties).FirstOrDefault
        If tableProperty Is Nothing Then
            Return False
        End If

        Dim tableStyle As TableStyle = tableProperty.TableStyle
        If tableStyle Is Nothing Then
            Return False
        End If

        ' The table's style reference is resolved to its Style definition so that the style name
        ' can be compared.
        Dim style As Style = WorkDocument.GetStyle(tableStyle, Nothing)
        If style Is Nothing Then
            Return False
        End If

        If Not TargetStyleName.Equals(style.StyleName.Val.InnerText) Then
            Return False
        End If

        ' Only the first cell of the first row is inspected.
        Dim firstTableCell As TableCell = workTable.Elements(Of TableRow).FirstOrDefault.Elements(Of TableCell).FirstOrDefault
        If Not firstTableCell.InnerText.Equals(November) AndAlso
           Not firstTableCell.InnerText.Equals(NovemberWithSpace) Then
            Return False
        End If

        Dim workSectionProperties As SectionProperties = WorkDocument.GetSectionProperties
        Dim workEndSectionPropertiesIndex As Integer = WorkDocument.Body.IndexOf(workSectionProperties)
        Dim workTableIndex As Integer = WorkDocument.Body.IndexOf(workTable)
        ' This counts paragraphs after the table and before the section properties. A table
        ' followed by one paragraph passes, while two or more fail.
        Dim workParagraphs As IEnumerable(Of Paragraph) = WorkDocument.Body.Elements(Of Paragraph).Where(
            Function(t) workTableIndex < WorkDocument.Body.IndexOf(t) AndAlso
                        WorkDocument.Body.IndexOf(t) < workEndSectionPropertiesIndex)
        If workParagraphs.Count > 1 Then
            Return False
        End If

        Return True
    End Function
End Class
