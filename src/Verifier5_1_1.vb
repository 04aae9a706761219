' Checks a Word document against an answer document for one task: a text box tagged by a
' content-control alias, and the paragraph after a heading. VerifyInner takes the first
' block-level content control in each body. Inside it, it finds the first text box holding a
' control whose alias equals TargetAliasVal. It requires equal text there, then passes the
' controls' properties to IsSameSdtProperties for a font and colour comparison. VerifyInnerMistake
' compares only the text of the paragraph immediately after the one containing TargetText.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_1_1
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Const TargetAliasVal As String = "要約"
    Const TargetText As String = "社会人向けビジネス研修のご案内"
    Protected Overrides Function VerifyInner() As Boolean

        Dim workBlock As SdtBlock = Me.WorkDocument.Body.Elements(Of SdtBlock)().FirstOrDefault
        If workBlock Is Nothing Then

            Return False
        End If
        ' A text box qualifies when any SdtAlias below it matches; the match is exact and
        ' case-sensitive, and the first qualifying text box wins.
        Dim workTextBox As TextBoxContent = workBlock.Descendants(Of TextBoxContent).FirstOrDefault(Function(t) t.Descendants(Of SdtAlias).FirstOrDefault(Function(s) s.Val.Value.Equals(TargetAliasVal)) IsNot Nothing)
        If workTextBox Is Nothing Then

            Return False
        End If



        Dim answerBlock As SdtBlock = Me.AnswerDocument.Body.Elements(Of SdtBlock)().FirstOrDefault
        Dim answerTextBox As TextBoxContent = answerBlock.Descendants(Of TextBoxContent).FirstOrDefault(Function(t) t.Descendants(Of SdtAlias).FirstOrDefault(Function(s) s.Val.Value.Equals(TargetAliasVal)) IsNot Nothing)

        ' InnerText joins all descendant text with no separators, so only the characters and their
        ' order must agree, not how they are split into runs.
        If Not workTextBox.InnerText.Equals(answerTextBox.InnerText) Then

            Return False
        End If


        Dim workSdtPr As SdtProperties = workTextBox.Descendants(Of SdtProperties).FirstOrDefault
        If workSdtPr Is Nothing Then

            Return False
        End If
        Dim answerSdtPr As SdtProperties = answerTextBox.Descendants(Of SdtProperties).FirstOrDefault

        If Not Me.IsSameSdtProperties(workSdtPr, answerSdtPr) Then

            Return False
        End If

        Return True
    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' NextSibling here is the immediate sibling; on the work side the null-conditional and
        ' TryCast turn a missing heading, or a sibling that is not a paragraph, into Nothing,
        ' which fails below.
        Dim workParagraph As Paragraph = TryCast(Me.WorkDocument.GetParagraph(TargetText, True, False, True)?.NextSibling, Paragraph)
        Dim answerParagraph As Paragraph = CType(Me.AnswerDocument.GetParagraph(TargetText, True, False, True).NextSibling(), Paragraph)
        If workParagraph Is Nothing Then

            Return False
        End If

        If Not workParagraph.InnerText.Equals(answerParagraph.InnerText) Then

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the first RunProperties directly under each SdtProperties. For RunFonts and Color,
    ''' each side must either have the element or lack it; for example, work with a Color and answer
    ''' without gives True Xor False, which is True, so the check fails. When both have it, the
    ''' Ascii, EastAsia and HighAnsi fonts, then the colour value and theme colour, must each pass
    ''' the base class comparison.
    ''' </summary>
    Private Function IsSameSdtProperties(ByVal workSdtPr As SdtProperties, ByVal answerSdtPr As SdtProperties) As Boolean

        Dim workRpr As RunProperties = workSdtPr.Elements(Of RunProperties).FirstOrDefault
        If workRpr Is Nothing Then

            Return False
        End If
        Dim answerRpr As RunProperties = answerSdtPr.Elements(Of RunProperties).FirstOrDefault
        If workRpr.RunFonts Is Nothing Xor answerRpr.RunFonts Is Nothing Then

            Return False
        End If
        If workRpr.RunFonts IsNot Nothing AndAlso answerRpr.RunFonts IsNot Nothing Then

            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(workRpr.RunFonts.Ascii, answerRpr.RunFonts.Ascii, Nothing) Then

                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(workRpr.RunFonts.EastAsia, answerRpr.RunFonts.EastAsia, Nothing) Then

                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(workRpr.RunFonts.HighAnsi, answerRpr.RunFonts.HighAnsi, Nothing) Then

                Return False
            End If
        End If
        If workRpr.Color Is Nothing Xor answerRpr.Color Is Nothing Then

            Return False
        End If
        If workRpr.Color IsNot Nothing AndAlso answerRpr.Color IsNot Nothing Then

            If Not Me.IsSameVal_OpenXmlSimpleType(Of StringValue)(workRpr.Color.Val, answerRpr.Color.Val, Nothing) Then

                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeColorValues))(workRpr.Color.ThemeColor, answerRpr.Color.ThemeColor, Nothing) Then

                Return False
            End If
        End If
        Return True
    End Function
End Class
