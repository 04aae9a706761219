' Checks the last table in the work document against the last table in the answer document, first
' by grid column widths and then by row heights. Both checks need equal counts and compare items
' pairwise in document order.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 【ドキュメント1.3-4】Verifierクラス
''' 問題で指示のあった表の行高さの指定答え合わせクラス
''' </summary>
Public Class Verifier1_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        If WorkDocument.GetTables().Count() = 0 Then Return False
        ' LastOrDefault picks the final table, so the target is the last one however many tables
        ' come before it.
        Dim workTable As Table = WorkDocument.GetTables().LastOrDefault()
        Dim ansTable As Table = AnswerDocument.GetTables().LastOrDefault()

        Dim workGrid As TableGrid = workTable.Elements(Of TableGrid)().FirstOrDefault()
        Dim ansGrid As TableGrid = ansTable.Elements(Of TableGrid)().FirstOrDefault()
        If workGrid.Elements(Of GridColumn)().Count() <> ansGrid.Elements(Of GridColumn)().Count() Then Return False
        For i As Integer = 0 To ansGrid.Elements(Of GridColumn)().Count() - 1
            ' Column widths are compared with 50 passed as a third argument, unlike the other
            ' comparisons in these verifiers.
            If Not IsSameVal_OpenXmlSimpleType(workGrid.Elements(Of GridColumn)().ElementAtOrDefault(i).Width, ansGrid.Elements(Of GridColumn)().ElementAtOrDefault(i).Width, 50) Then
                Return False
            End If
        Next
        ' Descendants also gathers row heights from nested tables, and rows with no height set
        ' contribute nothing, so the count reflects rows with an explicit height.
        Dim workRowHeight As IEnumerable(Of TableRowHeight) = workTable.Descendants(Of TableRowHeight)()
        Dim ansRowHeight As IEnumerable(Of TableRowHeight) = ansTable.Descendants(Of TableRowHeight)()
        If workRowHeight.Count() <> ansRowHeight.Count() Then Return False
        For i As Integer = 0 To ansRowHeight.Count() - 1
            ' Pairs go by position, e.g. answer heights on rows 1 and 3 are compared against the
            ' work table's first and second height elements, wherever those sit.
            If Not IsSameVal_OpenXmlLeafElement(workRowHeight.ElementAtOrDefault(i), ansRowHeight.ElementAtOrDefault(i)) Then Return False
        Next
        Return True
    End Function

End Class
