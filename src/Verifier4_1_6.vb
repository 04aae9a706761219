' Checks that the work document has exactly one table, and that its width matches the first table
' of the answer document in both value and width type. Missing table properties or a missing width
' in the work document fail, and the first mismatch returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_6

    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTables = WorkDocument.GetTables()
        ' Zero tables or more than one both fail, so an extra table inserted anywhere fails the
        ' check.
        If workTables.Count <> 1 Then
            Return False
        End If
        Dim workTable = workTables(0)
        Dim answerTable = AnswerDocument.GetTables()(0)

        '因子1：表の書式
        Dim workTblPr = workTable.Elements(Of TableProperties).FirstOrDefault
        If workTblPr Is Nothing Then
            Return False
        End If
        Dim answerTblPr = answerTable.Elements(Of TableProperties).FirstOrDefault
        Dim workTblW = workTblPr.TableWidth
        If workTblW Is Nothing Then
            Return False
        End If
        Dim answerTblW = answerTblPr.TableWidth
        If Not Me.IsSameVal_OpenXmlSimpleType(workTblW.Width, answerTblW.Width, Nothing) Then
            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(workTblW.Type, answerTblW.Type, Nothing) Then
            Return False
        End If

        Return True

    End Function

End Class
