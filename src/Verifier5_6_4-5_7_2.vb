' Checks a learner's Word document against an answer document with four verifier classes. Each
' class overrides VerifyInner from the shared base verifier and returns True only when all of its
' checks pass. Verifier5_6_4 pairs sections by position and compares their page borders.
' Verifier5_6_5 inspects only the work document's paragraph text. Verifier5_7_1 walks the
' hyperlinked paragraphs after a heading paragraph, and Verifier5_7_2 compares a drawing shape's
' text and the formatting of its first run. Every check returns False at the first mismatch, so
' later checks run only after earlier ones pass.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml


''' <summary>
''' Passes only when the work document has as many section property blocks as the answer and each
''' pair, matched by position, has equal page border settings.
''' </summary>
Public Class Verifier5_6_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' Descendants also finds section properties nested inside paragraphs, not just the body's
        ' final one, so a two-section document yields two entries in document order.
        Dim workSectionProperties = Me.WorkDocument.Body.Descendants(Of SectionProperties)()
        Dim answerSectionProperties = Me.AnswerDocument.Body.Descendants(Of SectionProperties)()



        ' A section count mismatch fails at once, and it keeps the index loop below from running
        ' past the end of the answer sequence.
        If Not workSectionProperties.Count().Equals(answerSectionProperties.Count()) Then
            Return False
        End If

        ' Pairing is by index: the i-th work section is compared with the i-th answer section, and
        ' ElementAtOrDefault re-enumerates the lazy sequence on each call.
        For i As Integer = 0 To workSectionProperties.Count - 1

            If Not IsSamePageBorders(workSectionProperties.ElementAtOrDefault(i), answerSectionProperties.ElementAtOrDefault(i)) Then
                Return False

            End If
        Next


        Return True

    End Function

    ''' <summary>
    ''' Uses the first PageBorders child of each section and compares the offset setting, then the
    ''' top, left, bottom and right borders in that order, stopping at the first difference.
    ''' </summary>
    Private Function IsSamePageBorders(workSectionProperties As SectionProperties, answerSectionProperties As SectionProperties) As Boolean

        If workSectionProperties Is Nothing Then Return False
        Dim workPageBorders = workSectionProperties.Elements(Of PageBorders)().FirstOrDefault()

        ' A work section without page borders fails, even when the answer section has none either.
        If workPageBorders Is Nothing Then Return False

        Dim answerPageBorders = answerSectionProperties.Elements(Of PageBorders)().FirstOrDefault

        If Not Me.IsSameVal_OpenXmlSimpleType(workPageBorders.OffsetFrom, answerPageBorders.OffsetFrom, Nothing) Then Return False

        ' Each side goes through the base IsSameBorder helper, and a difference on any single side
        ' fails the whole section.
        Dim workTopBorder = workPageBorders.TopBorder
        Dim answerTopBorder = answerPageBorders.TopBorder
        If Not Me.IsSameBorder(workTopBorder, answerTopBorder) Then Return False

        Dim workLeftBorder = workPageBorders.LeftBorder
        Dim answerLeftBorder = answerPageBorders.LeftBorder
        If Not Me.IsSameBorder(workLeftBorder, answerLeftBorder) Then Return False

        Dim workBottomBorder = workPageBorders.BottomBorder
        Dim answerBottomBorder = answerPageBorders.BottomBorder
        If Not Me.IsSameBorder(workBottomBorder, answerBottomBorder) Then Return False

        Dim workRightBorder = workPageBorders.RightBorder
        Dim answerRightBorder = answerPageBorders.RightBorder
        If Not Me.IsSameBorder(workRightBorder, answerRightBorder) Then Return False

        Return True


    End Function
End Class


''' <summary>
''' Checks only the work document: passes when no top-level body paragraph contains PreviousText and
''' at least one contains TargetText, so a partial replacement that leaves one old occurrence fails.
''' </summary>
Public Class Verifier5_6_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const PreviousText As String = "セミナー"
    Private Const TargetText As String = "研修"

    Protected Overrides Function VerifyInner() As Boolean

        ' Only direct child paragraphs of the body are searched, so text inside tables is not
        ' seen, while InnerText joins all runs so a match split across runs is still found.
        Dim previousTextParagraphs =
            From p In Me.WorkDocument.Body.Elements(Of Paragraph)
            Where p.InnerText.Contains(Verifier5_6_5.PreviousText)
        If previousTextParagraphs.Count > 0 Then
            Return False
        End If

        Dim targetTextParagraphs =
            From p In Me.WorkDocument.Body.Elements(Of Paragraph)
            Where p.InnerText.Contains(Verifier5_6_5.TargetText)
        If targetTextParagraphs.Count <= 0 Then
            Return False
        End If

        Return True

    End Function

End Class

''' <summary>
''' Passes when the hyperlinked paragraphs following the MokujiStartText paragraph match the
''' answer's in number, hyperlink text and count of Bold elements.
''' </summary>
Public Class Verifier5_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MokujiStartText As String = "目次"

    Protected Overrides Function VerifyInner() As Boolean

        ' The entries start at the paragraph right after the one GetParagraph finds; if no sibling
        ' paragraph follows in the work document, the check fails below.
        Dim workMokujiStart = Me.WorkDocument.GetParagraph(MokujiStartText, False, False, True).NextSibling(Of Paragraph)
        Dim answerMokujiStart = Me.AnswerDocument.GetParagraph(MokujiStartText, False, False, True).NextSibling(Of Paragraph)

        If workMokujiStart Is Nothing Then
            Return False
        Else

            Dim workMokujis = GetMokujiParagraphs(workMokujiStart)
            Dim answerMokujis = GetMokujiParagraphs(answerMokujiStart)

            ' A different number of entries fails before any text is compared, which also keeps
            ' the index loop within both lists.
            If Not workMokujis.Count.Equals(answerMokujis.Count) Then
                Return False
            Else
                ' For each pair, the hyperlink text is compared first and then the number of Bold
                ' elements inside the hyperlink. For example, a work entry with two bold runs
                ' fails against an answer entry with one, even when the text matches.
                For i As Integer = 0 To workMokujis.Count - 1

                    Dim workMokuji = workMokujis.ElementAtOrDefault(i)
                    Dim answerMokuji = answerMokujis.ElementAtOrDefault(i)

                    Dim workMokujiStr = Me.GetText(workMokuji.GetFirstChild(Of Hyperlink))
                    Dim answerMokujiStr = Me.GetText(answerMokuji.GetFirstChild(Of Hyperlink))

                    If Not workMokujiStr.Equals(answerMokujiStr) Then
                        Return False
                    End If

                    Dim workBolds = workMokuji.GetFirstChild(Of Hyperlink).Descendants(Of Bold)()
                    Dim answerBolds = answerMokuji.GetFirstChild(Of Hyperlink).Descendants(Of Bold)()

                    If Not workBolds.Count.Equals(answerBolds.Count) Then
                        Return False
                    End If

                Next

                Return True

            End If

        End If

    End Function

    ''' <summary>
    ''' Collects consecutive sibling paragraphs from startParagraph that each have a Hyperlink as a
    ''' direct child. It stops at the first paragraph without one or at the end of the siblings, and
    ''' a Nothing start yields an empty list.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim mokujis As New List(Of Paragraph)
        Dim mokujiParagraph = startParagraph
        While mokujiParagraph IsNot Nothing AndAlso mokujiParagraph.GetFirstChild(Of Hyperlink) IsNot Nothing
            mokujis.Add(mokujiParagraph)
            mokujiParagraph = mokujiParagraph.NextSibling(Of Paragraph)
        End While

        Return mokujis

    End Function


End Class

''' <summary>
''' Locates a paragraph by TargetWordArtText in both documents and compares the first drawing shape
''' found in each. The whole shape text must match, and the formatting of the shape's first run must
''' match too.
''' </summary>
Public Class Verifier5_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetWordArtText As String = "医食同源について"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraph = Me.WorkDocument.GetParagraph(TargetWordArtText, True, False, True)
        Dim workWordArts = workParagraph.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.WordprocessingShape)
        ' A work paragraph with no shape, or a shape with no run, fails before the answer document
        ' is read.
        If workWordArts Is Nothing OrElse workWordArts.Count = 0 Then
            Return False
        End If

        Dim workWordArt = workWordArts.ElementAtOrDefault(0)
        Dim workRun = workWordArt.Descendants(Of Run).FirstOrDefault

        If workRun Is Nothing Then Return False

        Dim answerParagraph = Me.AnswerDocument.GetParagraph(TargetWordArtText, True, False, True)
        Dim answerWordArts = answerParagraph.Descendants(Of DocumentFormat.OpenXml.Office2010.Word.DrawingShape.WordprocessingShape)
        Dim answerWordArt = answerWordArts.ElementAtOrDefault(0)
        Dim answerRun = answerWordArts.ElementAtOrDefault(0).Descendants(Of Run).FirstOrDefault

        ' InnerText covers the whole shape, so any difference in its text fails even if the first
        ' runs are formatted alike.
        If Not workWordArt.InnerText.Equals(answerWordArt.InnerText) Then
            Return False
        End If

        Return Me.Compare(workRun, answerRun)

    End Function

    ''' <summary>
    ''' Compares the first RunProperties under each run in this order: color value, then the Office
    ''' 2010 shadow, then the text outline. Missing run properties on either side fail.
    ''' </summary>
    Private Function Compare(workRun As Run, answerRun As Run) As Boolean
        Dim workRunProperties = workRun.Descendants(Of RunProperties).FirstOrDefault
        Dim answerRunProperties = answerRun.Descendants(Of RunProperties).FirstOrDefault

        If workRunProperties Is Nothing OrElse answerRunProperties Is Nothing Then Return False

        ' Color is compared only when both sides set it; if either omits Color, this step passes
        ' and the shadow and outline checks decide.
        If workRunProperties.Color IsNot Nothing AndAlso answerRunProperties.Color IsNot Nothing AndAlso Not workRunProperties.Color.Val.Value.Equals(answerRunProperties.Color.Val.Value) Then Return False

        If Not Me.Compare(workRunProperties.Shadow14, answerRunProperties.Shadow14) Then Return False

        If Not Me.Compare(workRunProperties.TextOutlineEffect, answerRunProperties.TextOutlineEffect) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Two absent shadows count as equal, while one absent fails. Otherwise alignment, blur radius,
    ''' distance, direction angle, element name and RGB color are compared in that order.
    ''' </summary>
    Private Function Compare(workShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow, answerShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow) As Boolean
        If workShadow Is Nothing AndAlso answerShadow Is Nothing Then Return True
        If workShadow Is Nothing Then Return False
        If answerShadow Is Nothing Then Return False

        If Not Me.IsSameVal_OpenXmlSimpleType(workShadow.Alignment, answerShadow.Alignment, Nothing) Then Return False

        If Not Me.IsSameVal_OpenXmlSimpleType(workShadow.BlurRadius, answerShadow.BlurRadius, Nothing) Then Return False

        If Not Me.IsSameVal_OpenXmlSimpleType(workShadow.DistanceFromText, answerShadow.DistanceFromText, Nothing) Then Return False

        If Not Me.IsSameVal_OpenXmlSimpleType(workShadow.DirectionAngle, answerShadow.DirectionAngle, Nothing) Then Return False

        If Not workShadow.XmlQualifiedName.Equals(answerShadow.XmlQualifiedName) Then Return False

        ' Xor is true when exactly one side has an RGB color element, so that case fails; when
        ' both lack one, color is not compared.
        If (workShadow.RgbColorModelHex Is Nothing Xor answerShadow.RgbColorModelHex Is Nothing) Then Return False
        If workShadow.RgbColorModelHex IsNot Nothing AndAlso answerShadow.RgbColorModelHex IsNot Nothing Then
            If Not Me.IsSameVal_OpenXmlSimpleType(workShadow.RgbColorModelHex.Val, answerShadow.RgbColorModelHex.Val, Nothing) Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Two absent outlines count as equal, while one absent fails. Otherwise alignment, cap type,
    ''' compound type and line width are compared, then the element name, then the solid fill's RGB
    ''' color.
    ''' </summary>
    Private Function Compare(workOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect, answerOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect) As Boolean


        If workOutline Is Nothing AndAlso answerOutline Is Nothing Then Return True
        If workOutline Is Nothing Then Return False
        If answerOutline Is Nothing Then Return False

        If Not workOutline.Alignment.Value.Equals(answerOutline.Alignment.Value) Then Return False

        If Not workOutline.CapType.Value.Equals(answerOutline.CapType.Value) Then Return False

        If Not workOutline.Compound.Value.Equals(answerOutline.Compound.Value) Then Return False

        If Not workOutline.LineWidth.Value.Equals(answerOutline.LineWidth.Value) Then Return False

        If Not workOutline.XmlQualifiedName.Equals(answerOutline.XmlQualifiedName) Then Return False

        If Not workOutline.XmlQualifiedName.Equals(answerOutline.XmlQualifiedName) Then Return False

        Dim workSolidColorFillProperties = workOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.SolidColorFillProperties).FirstOrDefault
        Dim answerSolidColorFillProperties = answerOutline.Elements(Of DocumentFormat.OpenXml.Office2010.Word.SolidColorFillProperties).FirstOrDefault

        ' The solid fill must be present on both sides or neither; when both have it, the RGB
        ' element follows the same presence rule before its values are compared.
        If (workSolidColorFillProperties Is Nothing Xor answerSolidColorFillProperties Is Nothing) Then Return False

        If workSolidColorFillProperties IsNot Nothing AndAlso answerSolidColorFillProperties IsNot Nothing Then

            If (workSolidColorFillProperties.RgbColorModelHex Is Nothing Xor answerSolidColorFillProperties.RgbColorModelHex Is Nothing) Then
                Return False
            End If
            If workSolidColorFillProperties.RgbColorModelHex IsNot Nothing AndAlso answerSolidColorFillProperties.RgbColorModelHex IsNot Nothing Then
                If Not Me.IsSameVal_OpenXmlSimpleType(workSolidColorFillProperties.RgbColorModelHex.Val, answerSolidColorFillProperties.RgbColorModelHex.Val, Nothing) Then Return False

            End If
        End If

        Return True

    End Function
End Class
