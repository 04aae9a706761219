' Finds the first table in both the work and answer documents that has a Text element exactly
' equal to TargetTableText. The work table's preferred width value and width type must match the
' answer's.
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_6_4
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetTableText As String = "本館・別館"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTable As Table = WorkDocument.GetTables() _
            .FirstOrDefault(Function(t) _
                        t.Descendants(Of Text)().Where(Function(u) u.Text.Equals(TargetTableText)).Count() > 0)

        Dim answerTable As Table = AnswerDocument.GetTables() _
            .FirstOrDefault(Function(t) _
                        t.Descendants(Of Text)().Where(Function(u) u.Text.Equals(TargetTableText)).Count() > 0)

        ' 表がない場合
        If workTable Is Nothing Then Return False

        Dim workTableProperties As TableProperties = workTable.Elements(Of TableProperties)().FirstOrDefault()
        ' Only a TableProperties that is a direct child of the table is read, and its TableWidth
        ' is used without a null check.
        Dim answerTableProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()

        ' 表の幅が異なる場合
        If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Width, answerTableProperties.TableWidth.Width, Nothing) Then Return False
        ' 表の幅の単位が異なる場合
        If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Type, answerTableProperties.TableWidth.Type, Nothing) Then Return False

        Return True
    End Function

End Class
