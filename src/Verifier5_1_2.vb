' Checks a heading paragraph's w14 text effects by comparing it with the answer document.
' VerifyInner finds the paragraph containing TargetText in both documents and requires paragraph
' properties on the work one. It then requires both a matching shadow (IsSameShadow) and a
' matching text outline (IsSameTextOutLineEffect). Each of those accepts an effect found in the
' paragraph properties, or else requires every run to carry the effect as it appears on the
' answer's first run. IsSameW14Shadow and IsSameW14TextOutLineEffect do the attribute-by-attribute
' comparison, while VerifyInnerMistake requires the next paragraph to carry neither effect.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_1_2
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    Const TargetText As String = "社会人向けビジネス研修のご案内"
    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim answerParagraph As Paragraph = Me.AnswerDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing Then

            Return False
        End If

        Dim workParagraphProperties As ParagraphProperties = workParagraph.ParagraphProperties
        If workParagraphProperties Is Nothing Then

            Return False
        End If
        Dim answerParagraphProperties As ParagraphProperties = answerParagraph.ParagraphProperties

        ' Both effect checks must pass; the shadow is checked first, so a paragraph with a wrong
        ' shadow fails without its outline being examined.
        If Not Me.IsSameShadow(workParagraph, answerParagraph) Then

            Return False
        End If
        If Not Me.IsSameTextOutLineEffect(workParagraph, answerParagraph) Then

            Return False
        End If

        Return True
    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' NextSibling(Of Paragraph) skips over siblings of other types, such as tables, to reach
        ' the next paragraph, unlike the plain NextSibling used in Verifier5_1_1.
        Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True).NextSibling(Of Paragraph)

        ' Descendants covers the paragraph properties and every run, so a shadow or outline
        ' anywhere in that paragraph, even on a single character, fails the check.
        If workParagraph.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.Shadow)().FirstOrDefault IsNot Nothing Then

            Return False
        End If
        If workParagraph.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect)().FirstOrDefault IsNot Nothing Then

            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True as soon as a shadow in the work paragraph's properties matches the answer's; a
    ''' mismatch there is not final, because the run-level check below gets a second chance.
    ''' </summary>
    Private Function IsSameShadow(ByVal workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean

        Dim workParagraphProperties As ParagraphProperties = workParagraph.ParagraphProperties
        If workParagraphProperties Is Nothing Then

            Return False
        End If
        Dim answerParagraphProperties As ParagraphProperties = answerParagraph.ParagraphProperties

        ' Descendants reaches into nested elements of the paragraph properties, such as the
        ' paragraph mark's run properties, not just its direct children.
        Dim workShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow = workParagraphProperties.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.Shadow)().FirstOrDefault
        Dim answerShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow = answerParagraphProperties.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.Shadow)().FirstOrDefault
        If workShadow IsNot Nothing Then

            If Me.IsSameW14Shadow(workShadow, answerShadow) Then

                Return True
            End If
        End If
        ' The answer's first run is the reference for every work run. Each work run must have a
        ' shadow equal to it; for example, with three runs of which the second has no shadow,
        ' IsSameW14Shadow receives Nothing and the loop returns False. A paragraph without runs
        ' skips the loop and passes.
        Dim answerRunShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow = answerParagraph.Elements(Of Run)().FirstOrDefault.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.Shadow)().FirstOrDefault
        For Each workRun As Run In workParagraph.Elements(Of Run)()

            Dim workRunShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow = workRun.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.Shadow)().FirstOrDefault
            If Not Me.IsSameW14Shadow(workRunShadow, answerRunShadow) Then

                Return False
            End If
        Next
        Return True
    End Function
    Private Function IsSameTextOutLineEffect(ByVal workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean

        Dim workParagraphProperties As ParagraphProperties = workParagraph.ParagraphProperties
        If workParagraphProperties Is Nothing Then

            Return False
        End If
        Dim answerParagraphProperties As ParagraphProperties = answerParagraph.ParagraphProperties

        Dim workTextOutLine As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = workParagraphProperties.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect)().FirstOrDefault
        Dim answerTextOutLine As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = answerParagraphProperties.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect)().FirstOrDefault
        ' Same two-stage rule as the shadow check: a matching outline in the paragraph properties
        ' settles it, otherwise every run is compared with the outline on the answer's first run.
        If workTextOutLine IsNot Nothing Then

            If Me.IsSameW14TextOutLineEffect(workTextOutLine, answerTextOutLine) Then

                Return True
            End If
        End If
        Dim answerRunTextOutLine As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = answerParagraph.Elements(Of Run)().FirstOrDefault.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect)().FirstOrDefault
        For Each workRun As Run In workParagraph.Elements(Of Run)()

            Dim workRunTextOutLine As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect = workRun.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect)().FirstOrDefault
            If Not Me.IsSameW14TextOutLineEffect(workRunTextOutLine, answerRunTextOutLine) Then

                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Compares two w14 shadows field by field, stopping at the first difference: alignment, blur
    ''' radius, direction, distance, the two scaling factors and the two skew angles, then the
    ''' colour.
    ''' </summary>
    Private Function IsSameW14Shadow(ByVal workShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow, answerShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow) As Boolean

        ' A work run without a shadow fails.
        If workShadow Is Nothing Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of RectangleAlignmentValues))(workShadow.Alignment, answerShadow.Alignment, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int64Value)(workShadow.BlurRadius, answerShadow.BlurRadius, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workShadow.DirectionAngle, answerShadow.DirectionAngle, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int64Value)(workShadow.DistanceFromText, answerShadow.DistanceFromText, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workShadow.HorizontalScalingFactor, answerShadow.HorizontalScalingFactor, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workShadow.VerticalScalingFactor, answerShadow.VerticalScalingFactor, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workShadow.HorizontalSkewAngle, answerShadow.HorizontalSkewAngle, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workShadow.VerticalSkewAngle, answerShadow.VerticalSkewAngle, Nothing) Then

            Return False
        End If
        ' The colour is compared only as an sRGB hex colour; if one shadow has it and the other
        ' does not, the Xor is True and the shadows differ. When both have it, the hex value must
        ' match, and the alpha child must likewise be present on both or neither, with equal
        ' values when present.
        If workShadow.RgbColorModelHex Is Nothing Xor answerShadow.RgbColorModelHex Is Nothing Then

            Return False
        End If
        If workShadow.RgbColorModelHex IsNot Nothing AndAlso answerShadow.RgbColorModelHex IsNot Nothing Then

            If Not Me.IsSameVal_OpenXmlSimpleType(Of HexBinaryValue)(workShadow.RgbColorModelHex.Val, answerShadow.RgbColorModelHex.Val, Nothing) Then

                Return False
            End If
            Dim workAlpha As Alpha = workShadow.RgbColorModelHex.Elements(Of Alpha).FirstOrDefault
            Dim answerAlpha As Alpha = answerShadow.RgbColorModelHex.Elements(Of Alpha).FirstOrDefault
            If workAlpha Is Nothing Xor answerAlpha Is Nothing Then

                Return False
            End If
            If workAlpha IsNot Nothing AndAlso answerAlpha IsNot Nothing Then

                If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workAlpha.Val, answerAlpha.Val, Nothing) Then

                    Return False
                End If
            End If
        End If
        Return True
    End Function
    Private Function IsSameW14TextOutLineEffect(ByVal workTextOutLine As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect, answerTextOutLine As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect) As Boolean

        ' Without an answer outline there is nothing to compare against, so the check fails, as
        ' it does for a work run without an outline.
        If answerTextOutLine Is Nothing OrElse workTextOutLine Is Nothing Then

            Return False
        End If
        ' Line width, cap type, compound type and pen alignment are compared in that order before
        ' any fill is looked at.
        If Not Me.IsSameVal_OpenXmlSimpleType(Of Int32Value)(workTextOutLine.LineWidth, answerTextOutLine.LineWidth, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of LineCapValues))(workTextOutLine.CapType, answerTextOutLine.CapType, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of CompoundLineValues))(workTextOutLine.Compound, answerTextOutLine.Compound, Nothing) Then

            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of PenAlignmentValues))(workTextOutLine.Alignment, answerTextOutLine.Alignment, Nothing) Then

            Return False
        End If

        ' A work outline must have a solid fill; an outline without one fails here regardless of
        ' what the answer has.
        Dim workSolidColorFill As SolidColorFillProperties = workTextOutLine.Elements(Of SolidColorFillProperties).FirstOrDefault
        If workSolidColorFill Is Nothing Then

            Return False
        End If
        Dim answerSolidColorFill As SolidColorFillProperties = answerTextOutLine.Elements(Of SolidColorFillProperties).FirstOrDefault
        ' The work fill is known to exist at this point, so this Xor fails exactly when the answer
        ' outline lacks a solid fill.
        If workSolidColorFill Is Nothing Xor answerSolidColorFill Is Nothing Then

            Return False
        End If
        If workSolidColorFill IsNot Nothing AndAlso answerSolidColorFill IsNot Nothing Then

            ' Inside the fill, the sRGB colour is required on both or neither; when on both, the
            ' hex values must match. A fill with no sRGB colour on either side passes without any
            ' colour comparison.
            If workSolidColorFill.RgbColorModelHex Is Nothing Xor answerSolidColorFill.RgbColorModelHex Is Nothing Then

                Return False
            End If
            If workSolidColorFill.RgbColorModelHex IsNot Nothing AndAlso answerSolidColorFill.RgbColorModelHex IsNot Nothing Then

                If Not Me.IsSameVal_OpenXmlSimpleType(Of HexBinaryValue)(workSolidColorFill.RgbColorModelHex.Val, answerSolidColorFill.RgbColorModelHex.Val, Nothing) Then

                    Return False
                End If
            End If
        End If
        Return True
    End Function

End Class
