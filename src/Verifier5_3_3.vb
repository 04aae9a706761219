' Finds the first table in each document with a cell whose text equals TableCellText. The work
' table must carry the answer's table style and the same horizontal and vertical banding flags in
' its table look. The first mismatch returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TableCellText As String = "主婦、一般事務、技術者"

	Protected Overrides Function VerifyInner() As Boolean
        '----------------------------------------------------
        '「主婦、一般事務、技術者」が含まれている表を取得
        '----------------------------------------------------
        Dim workTable As Table = Me.WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of TableCell).FirstOrDefault(Function(tc) tc.InnerText.Equals(TableCellText)) IsNot Nothing)
        If workTable Is Nothing Then Return False

        Dim answerTable As Table = Me.AnswerDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of TableCell).FirstOrDefault(Function(tc) tc.InnerText.Equals(TableCellText)) IsNot Nothing)

        '----------------------------------------------------
        '表のスタイルとスタイルオプションが一致するかを検証
        '----------------------------------------------------
        Dim workTblProperties As TableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim answerTblProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()

        ' Without table properties there is no style or look to compare, so the work table fails
        ' outright.
        If workTblProperties Is Nothing Then Return False

        ' 表のスタイル(Tablestyle)のチェック
        If workTblProperties.TableStyle Is Nothing Then Return False
        ' Only the style identifier in Val is compared, not the definition of the style it names.
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workTblProperties.TableStyle.Val, answerTblProperties.TableStyle.Val, Nothing) Then Return False

        ' 表のスタイルオプション(TableLook)のチェック
        If workTblProperties.TableLook Is Nothing Then Return False
        ' Only the two banding flags of the table look are checked, so other table look settings
        ' such as first row or last column may differ without failing.
        If Not IsSameVal_OpenXmlSimpleType(Of OnOffValue)(workTblProperties.TableLook.NoHorizontalBand, answerTblProperties.TableLook.NoHorizontalBand, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(Of OnOffValue)(workTblProperties.TableLook.NoVerticalBand, answerTblProperties.TableLook.NoVerticalBand, Nothing) Then Return False

        Return True
    End Function
End Class
