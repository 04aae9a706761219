' Grades a table-sizing task by finding, in both the work and answer documents, the first table
' with a Text element exactly equal to TargetText, then comparing the two tables' row heights and
' grid column widths. VerifyInner, the override run through the inherited verifier base, checks
' rows before columns and returns False on the first mismatch. Both checks pair elements by
' position. An absent setting matches only another absent setting.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 表のサイズを設定する
''' </summary>
Public Class Verifier4_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The lookup uses String.Equals, so the text must fill a whole Text element exactly. Text
    ''' split across several runs, or with extra spaces, does not match.
    ''' </summary>
    Const TargetText As String = "世界遺産の種類"

    '設問に沿った検証を行う
    '戻り値：True(正答)、False(誤答)
    Protected Overrides Function VerifyInner() As Boolean

        ' 検証対象の表を取得
        Dim workTable As Table = Me.WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(te) te.Text.Equals(TargetText)).Count() > 0)
        Dim answerTable As Table = Me.AnswerDocument.GetTables().Where(Function(t) t.Descendants(Of Text).Where(Function(te) te.Text.Equals(TargetText)).Count() > 0).FirstOrDefault()
        ' Only the work side is tested for absence, so the answer document is expected to contain
        ' the table.
        If workTable Is Nothing Then
            Return False
        End If

        ' 行の高さが一致しているか検証
        If Not Me.IsSameTableRowHeight(workTable, answerTable) Then
            Return False
        End If

        ' 列の幅が一致しているか検証
        If Not Me.IsSameTableColumnWidth(workTable, answerTable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 行の高さを検証
    ''' </summary>
    ''' <param name="workTable"></param>
    ''' <param name="answerTable"></param>
    ''' <returns></returns>
    Private Function IsSameTableRowHeight(workTable As Table, answerTable As Table) As Boolean

        ' Elements returns only direct TableRow children, so rows of nested tables are not
        ' compared here.
        Dim workTableRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        Dim answerTableRows As IEnumerable(Of TableRow) = answerTable.Elements(Of TableRow)()

        ' テーブルの行数が一致しなければ偽
        If workTableRows.Count <> answerTableRows.Count Then
            Return False
        End If

        ' Rows are paired by index: work row 2 is compared with answer row 2, whatever text they
        ' hold.
        For rowsIndex As Integer = 0 To workTableRows.Count - 1

            Dim workTableRow As TableRow = workTableRows.ElementAtOrDefault(rowsIndex)
            Dim answerTableRow As TableRow = answerTableRows.ElementAtOrDefault(rowsIndex)

            ' どちらか一方のみプロパティがあれば偽
            If workTableRow.TableRowProperties Is Nothing Xor answerTableRow.TableRowProperties Is Nothing Then
                Return False
            ElseIf workTableRow.TableRowProperties Is Nothing AndAlso answerTableRow.TableRowProperties Is Nothing Then
                ' When neither row has properties, neither has a height, so the pair counts as
                ' matching.
                Continue For
            End If

            ' Only the first TableRowHeight in each row is read. Its Val is the row height in
            ' twentieths of a point.
            Dim workRowHeight As TableRowHeight = workTableRow.TableRowProperties.Elements(Of TableRowHeight)().FirstOrDefault()
            Dim answerRowHeight As TableRowHeight = answerTableRow.TableRowProperties.Elements(Of TableRowHeight)().FirstOrDefault()

            ' どちらか一方のみ高さの設定があれば偽
            If workRowHeight Is Nothing Xor answerRowHeight Is Nothing Then
                Return False
            ElseIf workRowHeight Is Nothing AndAlso answerRowHeight Is Nothing Then
                Continue For
            End If

            ' 高さの設定が同一でなければ偽
            If Not Me.IsSameVal_OpenXmlSimpleType(Of UInt32Value)(workRowHeight.Val, answerRowHeight.Val, Nothing) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' 列の幅を検証
    ''' </summary>
    ''' <param name="workTable"></param>
    ''' <param name="answerTable"></param>
    ''' <returns></returns>
    Private Function IsSameTableColumnWidth(workTable As Table, answerTable As Table) As Boolean

        ' Unlike the row check, which uses Elements, Descendants also collects GridColumn elements
        ' from nested table grids, so those widths join the positional comparison.
        Dim workTableColumns As IEnumerable(Of GridColumn) = workTable.Descendants(Of GridColumn)()
        Dim answerTableColumns As IEnumerable(Of GridColumn) = answerTable.Descendants(Of GridColumn)()

        ' テーブルの列数が一致しなければ偽
        If workTableColumns.Count <> answerTableColumns.Count Then
            Return False
        End If

        ' Columns are paired in document order. A three-column grid matches only a three-column
        ' answer grid, compared first to first, second to second and third to third.
        For columnIndex As Integer = 0 To workTableColumns.Count - 1

            Dim workTableColumn As GridColumn = workTableColumns.ElementAtOrDefault(columnIndex)
            Dim answerTableColumn As GridColumn = answerTableColumns.ElementAtOrDefault(columnIndex)

            ' どちらか一方のみ幅の設定があれば偽
            If workTableColumn Is Nothing Xor answerTableColumn Is Nothing Then
                Return False
            ElseIf workTableColumn Is Nothing AndAlso answerTableColumn Is Nothing Then
                Continue For
            End If

            ' 幅の設定が同一でなければ偽
            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(workTableColumn.Width, answerTableColumn.Width, Nothing) Then
                Return False
            End If

        Next

        Return True

    End Function


End Class
