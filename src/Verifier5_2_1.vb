' Checks that the work document's page margins match the answer document's. It reads the section
' properties of each document, takes the first PageMargin element, and compares the top, bottom,
' left, right, header, footer and gutter values in turn. The first difference returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSectProp = WorkDocument.GetSectionProperties()
        Dim answerSectProp = AnswerDocument.GetSectionProperties()
        ' If the work document has no section properties, no margins can have been set, so the
        ' check fails before any comparison.
        If workSectProp Is Nothing Then
            Return False
        End If

        ' Only the first PageMargin child of the section is compared, and the work document must
        ' have one.
        Dim workPageMar = workSectProp.Elements(Of PageMargin)().FirstOrDefault()
        Dim answerPageMar = answerSectProp.Elements(Of PageMargin)().FirstOrDefault()
        If workPageMar Is Nothing Then
            Return False
        End If
        ' Each attribute is compared with IsSameVal_OpenXmlSimpleType, and the method stops at the
        ' first attribute that differs.
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Top, answerPageMar.Top, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Bottom, answerPageMar.Bottom, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Left, answerPageMar.Left, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Right, answerPageMar.Right, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Header, answerPageMar.Header, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Footer, answerPageMar.Footer, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageMar.Gutter, answerPageMar.Gutter, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
