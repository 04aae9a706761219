Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.5.4]P.2(「考察」以降)下2段落を太字にする
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_5_4
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' Returns True only when the last paragraph has no Bold, Color, FontSize or Indentation
    ''' element anywhere beneath it and the paragraph before it has at least one Bold element; the
    ''' first failed check returns False at once.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' Index 0 is the last paragraph of the document and index 1 is the one before it.
        For aIndex = 0 To 1

            ' Counts back from the end: with 10 paragraphs, aIndex 0 picks index 9 and aIndex 1
            ' picks index 8.
            Dim aParagraph = workDocument.Paragraphs(workDocument.Paragraphs.Count - 1 - aIndex).Source

            If aIndex = 0 Then
                '→元々太字なのであってはならない
                If aParagraph.Descendants(Of Bold).Count() <> 0 Then
                    Return False
                End If
                If aParagraph.Descendants(Of Color).Count() <> 0 Then
                    Return False
                End If
                If aParagraph.Descendants(Of FontSize).Count() <> 0 Then
                    Return False
                End If
                If aParagraph.Descendants(Of Indentation).Count() <> 0 Then
                    Return False
                End If
            Else
                '→太字であること
                If aParagraph.Descendants(Of Bold).Count() = 0 Then
                    Return False
                End If
            End If

        Next

        ' Reached only when both paragraphs passed their checks.
        Return True

    End Function

End Class
