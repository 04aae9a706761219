' Checks that the first table in the working document has the same caption value as the first
' table in the answer document, comparing the TableCaption element from each table's properties.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.5.3]文書内の表に"次の表"とキャプションを追加する
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_5_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' A working document without any table fails here, before the first table is read.
        If workDocument.GetTables().Count = 0 Then
            Return False
        End If

        Dim workTable As Table = workDocument.GetTables().FirstOrDefault()
        Dim answerTable As Table = answerDocument.GetTables().FirstOrDefault()

        Dim workTableProperties As TableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim answerTableProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()

        ' Only the caption element is compared; other table properties may differ.
        If Not IsSameVal_OpenXmlLeafElement(workTableProperties.TableCaption, answerTableProperties.TableCaption) Then
            Return False
        End If

        Return True

    End Function
End Class
