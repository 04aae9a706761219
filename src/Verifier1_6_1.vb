' Checks that the note paragraph marked with ※ was added below the table. VerifyInner trims both
' document texts, compares a 20-character window near the end with the answer, and requires every
' fragment in MeanTexts. VerifyRealInner checks only that the fragments are present.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.6.1]表の下に※印のついた段落を追加する
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_6_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private ReadOnly Property MeanTexts As List(Of String)
        Get

            ' A Static local in an instance property is kept per instance, so the list is built on
            ' first access and reused.
            Static aList As List(Of String)

            If aList Is Nothing Then
                aList = New List(Of String)
                aList.Add("※サンドペーパーは")
                aList.Add("一般的な「空研ぎ用」")
                aList.Add("弱く研ぐ場合は空研ぎ")
            End If

            Return aList

        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workText As String = GetText(workDocument)
        Dim answerText As String = GetText(answerDocument)

        ' Trailing spaces and newlines are trimmed first so they do not shift the window compared
        ' below.
        workText = StringUtility.TrimSpaceAndEndNewLine(workText)
        answerText = StringUtility.TrimSpaceAndEndNewLine(answerText)

        'textの後ろから30文字目以降の20文字一致
        If Not workText.Substring(workText.Length - 30, 20).Equals(answerText.Substring(answerText.Length - 30, 20)) Then
            Return False
        End If

        '指定文字列の存在確認
        For Each meanText In MeanTexts
            If workText.Contains(meanText) Then Continue For
            Return False
        Next

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        ' No trimming here, since only Contains is used.
        Dim workText As String = GetText(workDocument)

        '指定文字列の存在確認
        For Each meanText In MeanTexts
            If workText.Contains(meanText) Then Continue For
            Return False
        Next

        Return True

    End Function

End Class
