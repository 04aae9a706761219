' Compares one table between the work and answer documents: the first table holding a cell whose
' text equals TableCellText must have the answer's justification and every grid column width. Any
' failed check returns False at once.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TableCellText As String = "赤色群"

	Protected Overrides Function VerifyInner() As Boolean
        '----------------------------------------------------
        '「赤色群」が含まれている表を取得
        '----------------------------------------------------
        Dim workTable As Table = Me.WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of TableCell).FirstOrDefault(Function(tc) tc.InnerText.Equals(TableCellText)) IsNot Nothing)
		If workTable Is Nothing Then Return False

        Dim answerTable As Table = Me.AnswerDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of TableCell).FirstOrDefault(Function(tc) tc.InnerText.Equals(TableCellText)) IsNot Nothing)

        '----------------------------------------------------
        '表のプロパティ(TableProperties)が一致するかを検証
        '----------------------------------------------------
        Dim workTblProperties As TableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim answerTblProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()

        If workTblProperties Is Nothing Then Return False

        '表の配置(TableJustification)のチェック
        If workTblProperties.TableJustification Is Nothing Then Return False
        ' The work table must declare a justification, and its Val is then compared with the
        ' answer's.
        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TableRowAlignmentValues))(workTblProperties.TableJustification.Val, answerTblProperties.TableJustification.Val, Nothing) Then Return False

        '----------------------------------------------------
        '表の幅を検証
        '----------------------------------------------------
        Dim workColumns As IEnumerable(Of GridColumn) = workTable.Descendants(Of GridColumn)()
        Dim answerColumns As IEnumerable(Of GridColumn) = answerTable.Descendants(Of GridColumn)()

        ' Equal counts keep the index into answerColumns below in range; for example, 3 work
        ' columns against 4 answer columns returns False.
        If workColumns.Count <> answerColumns.Count Then Return False

        For i As Integer = 0 To workColumns.Count - 1
            ' Widths are compared pairwise in grid order, so two swapped columns of different
            ' widths fail.
            If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workColumns(i).Width, answerColumns(i).Width, Nothing) Then Return False
        Next

        Return True
    End Function
End Class
