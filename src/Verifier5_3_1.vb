' Checks the alternative text of the captioned table. The first table with a matching TableCaption
' is taken from each document, and their TableDescription values are compared by the base class
' helper.
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_3_1
    Inherits AbstractWordprocessingDocumentVerifier


    Private Const CaptionText As String = "6つの基礎食品群"

    Protected Overrides Function VerifyInner() As Boolean

        ' The table is identified by its caption value rather than its position, so extra tables
        ' do not change which one is checked.
        Dim workTable As Table = WorkDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of TableCaption).FirstOrDefault(Function(tc) tc.Val.Value.Equals(CaptionText)) IsNot Nothing)
        If workTable Is Nothing Then
            Return False
        End If

        Dim answerTable As Table = AnswerDocument.GetTables().FirstOrDefault(Function(t) t.Descendants(Of TableCaption).FirstOrDefault(Function(tc) tc.Val.Value.Equals(CaptionText)) IsNot Nothing)
        Dim workTableProperties = workTable.Elements(Of TableProperties).FirstOrDefault()
        Dim answerTableProperties = answerTable.Elements(Of TableProperties).FirstOrDefault()

        If Not MyBase.IsSameVal_OpenXmlLeafElement(Of TableDescription)(workTableProperties.TableDescription, answerTableProperties.TableDescription) Then
            Return False
        End If

        Return True

    End Function

End Class
