' Checks the character styles around TargetText against the answer document. VerifyInner finds the
' paragraph holding TargetText in both documents and takes the answer's style from the run whose
' text equals TargetText. Every work run before the citation run, the one containing
' TargetAfterText, must carry an equal style, while the citation run and the text targetbeforeText
' carry none. IsSameStyle decides equality on the style name, the presence of run properties and
' the color.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const targetbeforeText As String = "たとえば、"
    Private Const TargetText As String = "「九月二十日のころ、ある人に誘はれたてまつりて、明けくるまで月見ありくことはべりしに、・・・妻戸を今少しおしあけて月見るけしきなり。」"
    Private Const TargetAfterText As String = "（徒然草　第"


    Protected Overrides Function VerifyInner() As Boolean
        Dim targetParagraph As Paragraph =
            WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim expectedParagraph As Paragraph =
            AnswerDocument.GetParagraph(TargetText, True, False, True)

        ' A style found on the lead-in text targetbeforeText fails the check.
        If (WorkDocument.GetStyleByText(targetbeforeText, False) IsNot Nothing) Then
            Return False
        End If

        Dim workRuns As IEnumerable(Of Run) = targetParagraph.Elements(Of Run)()
        Dim workCitationRun As Run =
            workRuns?.FirstOrDefault(Function(r) r.InnerText.Contains(TargetAfterText))
        If workCitationRun Is Nothing Then
            Return False
        End If
        ' The citation run itself must have no style.
        If WorkDocument.GetStyleByRun(workCitationRun) IsNot Nothing Then
            Return False
        End If

        Dim expectedRuns As IEnumerable(Of Run) = expectedParagraph.Elements(Of Run)()
        Dim expectedTarget As Run =
            expectedRuns?.FirstOrDefault(Function(r) r.InnerText.Equals(TargetText))
        Dim answerStyle As Style =
            AnswerDocument.GetStyleByRun(expectedTarget)

        '0から数えて、ターゲットの一つ前まで
        Dim insertIdx As Integer = workRuns.IndexOf(workCitationRun) - 1
        ' Every run before the citation is compared. For example, runs [quote, citation] give
        ' IndexOf 1 and insertIdx 0, so only the quote run is checked; a citation in the first run
        ' gives -1 and fails.
        If insertIdx = -1 Then
            Return False
        End If
        For i As Integer = 0 To insertIdx
            Dim r As Run = workRuns(i)
            Dim workStyle As Style =
                    WorkDocument.GetStyleByRun(r)
            If (workStyle Is Nothing) Then
                Return False
            End If
            If IsSameStyle(workStyle, answerStyle) = False Then
                Return False
            End If
        Next

        Return True

    End Function

    Private Function IsSameStyle(workStyle As Style, answerStyle As Style) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
            Return False

        End If

        ' Both styles must either have run properties or lack them. Once this passes, an answer
        ' style without them means neither has any, so the names alone decide.
        If (workStyle.StyleRunProperties Is Nothing Xor answerStyle.StyleRunProperties Is Nothing) Then
            Return False
        End If

        If (answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing) Then
            Return True
        End If


        ' Italic and ItalicComplexScript are compared only for presence, never by value.
        If (workStyle.StyleRunProperties.Italic Is Nothing Xor answerStyle.StyleRunProperties.Italic Is Nothing) Then
            Return False
        End If

        If (workStyle.StyleRunProperties.ItalicComplexScript Is Nothing Xor answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Then
            Return False
        End If

        If (workStyle.StyleRunProperties.Color Is Nothing Xor answerStyle.StyleRunProperties.Color Is Nothing) Then
            Return False
        End If

        ' A Color element is required on both sides; its value, theme color and theme tint must
        ' then all match.
        If (workStyle.StyleRunProperties.Color Is Nothing AndAlso answerStyle.StyleRunProperties.Color Is Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint, Nothing) Then
            Return False
        End If


        Return True
    End Function

End Class
