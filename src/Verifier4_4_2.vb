' Grades a header-row task by finding the first table in each document with a Text element exactly
' equal to TargetText. It then checks, row by row, that the repeat-as-header and cannot-split
' elements appear in the same rows of the work table as in the answer table. VerifyInner returns
' False if the work table is missing and otherwise returns the result of that row walk. Only the
' presence of these elements is compared, never their values.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 
''' 先頭行を含める場合(チェック入)
''' 先頭行を繰り返す
''' 先頭行中のセルは分割しない
''' </summary>
Public Class Verifier4_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText As String = "日本の文化遺産"

    '設問に沿った検証を行う
    '戻り値：True(正答)、False(誤答)
    Protected Overrides Function VerifyInner() As Boolean

        ' 検証対象の表を取得
        Dim workTable As Table = Me.WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of Text).Where(Function(te) te.Text.Equals(TargetText)).Count() > 0)
        Dim answerTable As Table = Me.AnswerDocument.GetTables().Where(Function(t) t.Descendants(Of Text).Where(Function(te) te.Text.Equals(TargetText)).Count() > 0).FirstOrDefault()
        If workTable Is Nothing Then
            Return False
        End If

        ' 先頭行の繰り返しが設定されており,かつ分割されないものであるかを検証
        If Not Me.IsSameTableHeader(workTable, answerTable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' セル分割のオプションと繰り返し行に関わる検証
    ''' </summary>
    ''' <param name="workTable"></param>
    ''' <param name="answerTable"></param>
    ''' <returns></returns>
    Private Function IsSameTableHeader(workTable As Table, answerTable As Table) As Boolean

        ' Only direct rows are taken and paired by position, so a different row count fails before
        ' any row is inspected.
        Dim workTableRows As IEnumerable(Of TableRow) = workTable.Elements(Of TableRow)()
        Dim answerTableRows As IEnumerable(Of TableRow) = answerTable.Elements(Of TableRow)()

        ' テーブルの行数が一致しなければ偽
        If workTableRows.Count <> answerTableRows.Count Then
            Return False
        End If

        For rowsIndex As Integer = 0 To workTableRows.Count - 1

            Dim workTableRow As TableRow = workTableRows.ElementAtOrDefault(rowsIndex)
            Dim answerTableRow As TableRow = answerTableRows.ElementAtOrDefault(rowsIndex)

            ' どちらか一方のみプロパティがあれば偽
            If workTableRow.TableRowProperties Is Nothing Xor answerTableRow.TableRowProperties Is Nothing Then
                Return False
            ElseIf workTableRow.TableRowProperties Is Nothing AndAlso answerTableRow.TableRowProperties Is Nothing Then
                ' When neither row has properties, neither has a header or cannot-split setting,
                ' so the pair matches.
                Continue For
            End If

            Dim workTableHeader As TableHeader = workTableRow.TableRowProperties.Elements(Of TableHeader)().FirstOrDefault()
            Dim answertableHeader As TableHeader = answerTableRow.TableRowProperties.Elements(Of TableHeader)().FirstOrDefault()

            '繰り返しの設定状態が偽
            If workTableHeader Is Nothing Xor answertableHeader Is Nothing Then
                Return False
            ElseIf workTableHeader Is Nothing AndAlso answertableHeader Is Nothing Then
                ' When neither row repeats as a header, that row's cannot-split setting is not
                ' examined.
                Continue For
            End If

            ' On a repeated header row, only whether the cannot-split element exists is compared.
            Dim workCantSplit As CantSplit = workTableRow.TableRowProperties.Elements(Of CantSplit)().FirstOrDefault()
            Dim answerCantSplit As CantSplit = answerTableRow.TableRowProperties.Elements(Of CantSplit)().FirstOrDefault()

            '分割しない設定の状態が偽
            If workCantSplit Is Nothing Xor answerCantSplit Is Nothing Then
                Return False
            End If

        Next

        ' Reaching this point means every row agreed on header presence, and every header row also
        ' agreed on cannot-split presence.
        Return True

    End Function

End Class
