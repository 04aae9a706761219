' Compares the first table in the work document with the first table in the answer document. It
' checks that the row counts match, then that each pair of rows has the same number of cells. For
' each pair of cells it compares the width settings and the text. The first difference returns
' False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier3_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        '表を取得
        Dim workTable As Table = Me.WorkDocument.GetTables().FirstOrDefault()
        Dim answerTable As Table = Me.AnswerDocument.GetTables().FirstOrDefault()
        If workTable Is Nothing Then
            Return False
        End If

        '行数の比較
        If workTable.Elements(Of TableRow)().Count <> answerTable.Elements(Of TableRow)().Count Then
            Return False
        End If

        'セルの内容を比較
        For i As Integer = 0 To workTable.Elements(Of TableRow)().Count - 1
            Dim workTableRow As TableRow = workTable.Elements(Of TableRow)()(i)
            Dim answerTableRow As TableRow = answerTable.Elements(Of TableRow)()(i)
            If workTableRow.Elements(Of TableCell)().Count <> answerTableRow.Elements(Of TableCell)().Count Then
                Return False
            End If
            For j As Integer = 0 To workTableRow.Elements(Of TableCell)().Count - 1
                Dim workTableCell As TableCell = workTableRow.Elements(Of TableCell)()(j)
                Dim answerTableCell As TableCell = answerTableRow.Elements(Of TableCell)()(j)
                ' A cell that has properties paired with a cell that has none is a mismatch. When
                ' both have none, the width check is skipped and only the text is compared.
                If workTableCell.TableCellProperties Is Nothing Xor answerTableCell.TableCellProperties Is Nothing Then
                    Return False
                End If
                If workTableCell.TableCellProperties IsNot Nothing AndAlso answerTableCell.TableCellProperties IsNot Nothing Then
                    Dim workTableCellWidth As TableCellWidth = workTableCell.TableCellProperties.TableCellWidth
                    Dim answerTableCellWidth As TableCellWidth = answerTableCell.TableCellProperties.TableCellWidth
                    If workTableCellWidth Is Nothing Xor answerTableCellWidth Is Nothing Then
                        Return False
                    End If
                    If workTableCellWidth IsNot Nothing AndAlso answerTableCellWidth IsNot Nothing Then
                        ' Both the width value and its type must agree. For example, 2000 dxa
                        ' against 2000 pct fails on the type.
                        If Not IsSameVal_OpenXmlSimpleType(workTableCellWidth.Width, answerTableCellWidth.Width, Nothing) Then
                            Return False
                        End If
                        If Not IsSameVal_OpenXmlSimpleType(workTableCellWidth.Type, answerTableCellWidth.Type, Nothing) Then
                            Return False
                        End If
                    End If
                End If
                ' The cell text is compared exactly, and this applies whether or not the widths
                ' were checked.
                If Not workTableCell.InnerText.Equals(answerTableCell.InnerText) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function

End Class
