' Checks text in the work document in two ways. VerifyInner needs the trimmed answer text to
' appear inside the trimmed work text, with the same first character. VerifyRealInner needs each
' of four fixed phrases to appear anywhere in the untrimmed work text.
Imports DocumentFormat.OpenXml

Public Class Verifier3_6_1
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Private ReadOnly Property MeanTexts() As List(Of String)
        Get
            ' A Static local keeps the list between calls on the same instance, so it is filled
            ' only on first use.
            Static meanTextList As List(Of String)
            If meanTextList Is Nothing Then
                meanTextList = New List(Of String)()
                meanTextList.Add("お電話でのお問い合わせ")
                meanTextList.Add("利用目的、利用希望日、活動内容についてご連絡ください")
                meanTextList.Add("利用開始")
                meanTextList.Add("当日、利用開始前に所定の手続きを行っていただきます。")
            End If
            Return meanTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workText As String = GetText(WorkDocument)
        Dim answerText As String = GetText(AnswerDocument)

        ' 空白文字列やCr~LF~を除去
        workText = Mos2016.Core.StringUtility.TrimSpaceAndEndNewLine(workText)
        answerText = Mos2016.Core.StringUtility.TrimSpaceAndEndNewLine(answerText)

        ' テキストを含まない場合
        If Not workText.Contains(answerText) Then Return False

        ' 先頭の1文字が異なる場合
        If Not workText.Substring(0, 1).Equals(answerText.Substring(0, 1)) Then Return False

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        Dim workText As String = GetText(WorkDocument)

        ' Each phrase only has to be present; their order and position are not checked.
        For Each meanText As String In MeanTexts
            ' テキストを含まない場合
            If Not workText.Contains(meanText) Then Return False
        Next

        Return True
    End Function

End Class
