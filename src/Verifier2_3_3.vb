' Checks that the worked document's table at index 1 uses the same named table style as the answer
' document's table at index 1. Both documents must first hold the same number of tables.
' GetTableStyle resolves the style element from a table's own properties through the document's
' style lookup.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_3_3
    Inherits AbstractWordprocessingDocumentVerifier

#Region "Objects"

    Protected Overrides Function VerifyInner() As Boolean
        ' A differing table count fails at once, before any table is indexed.
        If WorkDocument.GetTables.Count <> AnswerDocument.GetTables.Count Then
            Return False
        Else
            Dim workTable As DocumentFormat.OpenXml.Wordprocessing.Table = WorkDocument.GetTables(1)
            Dim answerTable As DocumentFormat.OpenXml.Wordprocessing.Table = AnswerDocument.GetTables(1)
            Dim workStyle As DocumentFormat.OpenXml.Wordprocessing.Style = GetTableStyle(WorkDocument, workTable)
            Dim answerStyle As DocumentFormat.OpenXml.Wordprocessing.Style = GetTableStyle(AnswerDocument, answerTable)
            ' A table with no style reference yields Nothing from GetTableStyle and fails here.
            If workStyle Is Nothing Then
                Return False
            ElseIf Not Me.IsSameVal_OpenXmlSimpleType(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
                Return False
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' TableStyleの取得
    ''' </summary>
    Private Function GetTableStyle(document As WordprocessingDocument, table As DocumentFormat.OpenXml.Wordprocessing.Table) As DocumentFormat.OpenXml.Wordprocessing.Style
        ' Only the first TableProperties that is a direct child of the table is read.
        Dim tableProperties As DocumentFormat.OpenXml.Wordprocessing.TableProperties = table.Elements(Of DocumentFormat.OpenXml.Wordprocessing.TableProperties).FirstOrDefault
        If tableProperties.TableStyle Is Nothing Then
            Return Nothing
        Else
            Return document.GetStyle(tableProperties.TableStyle, Nothing)
        End If
    End Function

#End Region

End Class
