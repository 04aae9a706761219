' Checks that the work document's target paragraph sits directly after the TargetBeforeText
' paragraph and not after the TargetAfterText paragraph. The target paragraph is looked up with
' isLike set to False, and the two neighbours with True. The answer document is not used.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "一本の編み糸から時間をかけて作り上げる手編みのセーターは市販のものにない上質な温もりがあります。お好きな色の編み糸を選んで、世界でひとつだけのオリジナルセーターを編んでみませんか。"
    Private Const TargetBeforeText As String = "手編みセーターの作り方"
    Private Const TargetAfterText As String = "準備するもの"

    Protected Overrides Function VerifyInner() As Boolean

        Dim targetParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, False, False, True)
        If targetParagraph Is Nothing Then
            Return False
        End If

        Dim beforeParagraph As Paragraph = WorkDocument.GetParagraph(TargetBeforeText, True, False, True)
        If beforeParagraph Is Nothing Then
            Return False
        End If

        Dim afterParagraph As Paragraph = WorkDocument.GetParagraph(TargetAfterText, True, False, True)
        If afterParagraph Is Nothing Then
            Return False
        End If

        Dim targetIndex As Integer = WorkDocument.GetParagraphs().IndexOf(targetParagraph)
        Dim beforeIndex As Integer = WorkDocument.GetParagraphs().IndexOf(beforeParagraph)
        Dim afterIndex As Integer = WorkDocument.GetParagraphs().IndexOf(afterParagraph)

        If targetIndex < beforeIndex OrElse afterIndex < targetIndex Then
            Return False
        End If

        ' The target must be the very next paragraph: with the heading at index 4, a target at
        ' index 5 and a following paragraph at index 6 pass, while a target at index 6 fails.
        If beforeIndex + 1 <> targetIndex Then
            Return False
        End If

        Return True

    End Function

End Class
