' Checks that a footer holds a right-aligned page-number content control, scanning every footer
' part and every block-level content control in it.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports System.Text.RegularExpressions

''' <summary>
''' ページ番号をフッター右に挿入
''' </summary>
Public Class Verifier1_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim flagExistsNumber As Boolean = False

        For Each footerPart As FooterPart In WorkDocument.Document.MainDocumentPart.FooterParts

            For Each sdtBlockItem As SdtBlock In footerPart.Footer.Descendants(Of SdtBlock)
                ' The pattern expects the field instruction, then one digit of displayed page
                ' number, then a space, a bar and a space.
                If Regex.IsMatch(sdtBlockItem.InnerText, "^PAGE   \\\* MERGEFORMAT\d \| ") Then
                    Dim alignment As Justification = sdtBlockItem.Descendants(Of Justification).FirstOrDefault()
                    If alignment Is Nothing Then
                        Continue For 'ページ番号の記述ですが右寄せでない場合.
                    End If
                    If Not "right".Equals(alignment.Val.InnerText) Then
                        Return False 'ページ番号の記述で右寄せが無い場合.
                    End If

                    flagExistsNumber = True 'フッター右にページ番号を挿入完了
                End If
            Next
        Next

        ' True only when at least one matching control is right-aligned and no matching control
        ' has another alignment.
        Return flagExistsNumber

    End Function
End Class
