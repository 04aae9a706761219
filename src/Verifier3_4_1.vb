' Compares a shape in the work document with the same shape in the answer document. In each
' document it finds the paragraph that holds the target text and takes the first
' WordprocessingShape in that paragraph and the first run inside the shape. It then checks, in
' order, the horizontal anchor position, the vertical anchor position, the shape's text, and
' finally the run's formatting. The run formatting goes through the Compare overloads: the Run
' overload checks colour and hands the shadow and text outline to the two effect-specific
' overloads. The first failed check returns False, and True comes only after every check has
' passed.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier3_4_1
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Used to locate the paragraph holding the shape in both the work and the answer document.
    ''' </summary>
    Private Const TargetWordArtText As String = "ザックリと日本の歴史"
    ''' <summary>
    ''' Tolerance for the vertical offset when the work shape is positioned relative to something
    ''' other than the answer's reference. At 0, only an offset of exactly 0 passes; for example
    ''' "-1" fails because -1 &lt; -0.
    ''' </summary>
    Private Const VerticalOffset As Integer = 0

    Protected Overrides Function VerifyInner() As Boolean

        '図形を抽出
        Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetWordArtText, True, False, True)
        Dim workShapes As IEnumerable(Of WordprocessingShape) = workParagraph.Descendants(Of WordprocessingShape)()
        ' Only the work side is guarded here, because the answer document is the reference and its
        ' first shape is indexed directly below.
        If workShapes Is Nothing OrElse workShapes.Count = 0 Then
            Return False
        End If
        Dim workShape As WordprocessingShape = workShapes(0)
        Dim workRun As Run = workShape.Descendants(Of Run).FirstOrDefault()
        If workRun Is Nothing Then
            Return False
        End If

        Dim answerParagraph As Paragraph = Me.AnswerDocument.GetParagraph(TargetWordArtText, True, False, True)
        Dim answerShapes As IEnumerable(Of WordprocessingShape) = answerParagraph.Descendants(Of WordprocessingShape)()
        Dim answerShape As WordprocessingShape = answerShapes(0)
        Dim answerRun As Run = answerShapes(0).Descendants(Of Run).FirstOrDefault()

        '図形の配置設定
        Dim workHorizontalPosition As HorizontalPosition = workParagraph.Descendants(Of HorizontalPosition).FirstOrDefault()
        Dim answerHorizontalPosition As HorizontalPosition = answerParagraph.Descendants(Of HorizontalPosition).FirstOrDefault()
        ' Fails when exactly one of the two documents has a horizontal position. When both lack
        ' one, the horizontal check is skipped.
        If workHorizontalPosition Is Nothing Xor answerHorizontalPosition Is Nothing Then
            Return False
        End If
        If workHorizontalPosition IsNot Nothing AndAlso answerHorizontalPosition IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(workHorizontalPosition.RelativeFrom, answerHorizontalPosition.RelativeFrom, Nothing) Then
                Return False
            End If
            ' The work alignment is read with ?., so a work position that has no alignment gives
            ' Nothing, and String.Equals(Nothing) returns False.
            If Not answerHorizontalPosition.HorizontalAlignment.Text.Equals(workHorizontalPosition.HorizontalAlignment?.Text) Then
                Return False
            End If
        End If
        Dim workVerticalPosition As VerticalPosition = workParagraph.Descendants(Of VerticalPosition).FirstOrDefault()
        Dim answerVerticalPosition As VerticalPosition = answerParagraph.Descendants(Of VerticalPosition).FirstOrDefault()
        If workVerticalPosition Is Nothing Xor answerVerticalPosition Is Nothing Then
            Return False
        End If
        If workVerticalPosition IsNot Nothing AndAlso answerVerticalPosition IsNot Nothing Then
            ' If both relativeFrom values match, the alignment is compared only when the work
            ' shape has one. Otherwise the work shape is accepted only if it is positioned from
            ' the paragraph with an explicit offset inside ±VerticalOffset.
            If IsSameVal_OpenXmlSimpleType(workVerticalPosition.RelativeFrom, answerVerticalPosition.RelativeFrom, Nothing) Then
                If workVerticalPosition.VerticalAlignment IsNot Nothing Then
                    If Not answerVerticalPosition.VerticalAlignment.Text.Equals(workVerticalPosition.VerticalAlignment.Text) Then
                        Return False
                    End If
                End If
            Else
                If workVerticalPosition.RelativeFrom.Value <> VerticalRelativePositionValues.Paragraph Then
                    Return False
                End If
                If workVerticalPosition.PositionOffset Is Nothing Then
                    Return False
                End If
                ' Offsets are stored as text, so the value must be parsed before the range test.
                ' Text that is not an integer throws here instead of returning False.
                Dim offset As Integer = Integer.Parse(workVerticalPosition.PositionOffset.Text)
                If offset < -VerticalOffset OrElse VerticalOffset < offset Then
                    Return False
                End If
            End If
        End If

        '整形後の図形の比較
        If Not workShape.InnerText.Equals(answerShape.InnerText) Then
            Return False
        End If

        ' Only the formatting of the first run inside each shape decides the final result.
        Return Compare(workRun, answerRun)

    End Function

    ''' <summary>
    ''' Takes the first RunProperties under each run and fails when either side has none. Colour is
    ''' optional, but shadow and outline must match in presence and in their attributes.
    ''' </summary>
    Private Overloads Function Compare(workRun As Run, answerRun As Run) As Boolean

        Dim workRunProperties As RunProperties = workRun.Descendants(Of RunProperties).FirstOrDefault()
        Dim answerRunProperties As RunProperties = answerRun.Descendants(Of RunProperties).FirstOrDefault()
        If workRunProperties Is Nothing OrElse answerRunProperties Is Nothing Then
            Return False
        End If

        '文字色
        If (workRunProperties.Color IsNot Nothing) AndAlso (answerRunProperties.Color IsNot Nothing) Then
            If Not workRunProperties.Color.Val.Value.Equals(answerRunProperties.Color.Val.Value) Then
                Return False
            End If
        End If

        '文字に影を付ける
        If Not Compare(workRunProperties.Shadow14, answerRunProperties.Shadow14) Then
            Return False
        End If

        '文字のアウトラインを設定する
        If Not Compare(workRunProperties.TextOutlineEffect, answerRunProperties.TextOutlineEffect) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Two missing shadows count as equal, and one missing shadow counts as a mismatch. When both
    ''' exist, the checks run in this order: alignment, blur, distance, direction, element name,
    ''' then the hex colour of the RgbColorModelHex child. Each attribute is read through .Value, so
    ''' both shadows are expected to carry all of them.
    ''' </summary>
    Private Overloads Function Compare(workShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow, answerShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow) As Boolean
        If workShadow Is Nothing AndAlso answerShadow Is Nothing Then
            Return True
        ElseIf workShadow Is Nothing Then
            Return False
        ElseIf answerShadow Is Nothing Then
            Return False
        End If

        If Not workShadow.Alignment.Value.Equals(answerShadow.Alignment.Value) Then
            Return False
        End If

        If Not workShadow.BlurRadius.Value.Equals(answerShadow.BlurRadius.Value) Then
            Return False
        End If

        If Not workShadow.DistanceFromText.Value.Equals(answerShadow.DistanceFromText.Value) Then
            Return False
        End If

        If Not workShadow.DirectionAngle.Value.Equals(answerShadow.DirectionAngle.Value) Then
            Return False
        End If

        If Not workShadow.XmlQualifiedName.Equals(answerShadow.XmlQualifiedName) Then
            Return False
        End If

        If Not workShadow.RgbColorModelHex.Val.Value.Equals(answerShadow.RgbColorModelHex.Val.Value) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the same null rule as the shadow overload. It then compares alignment, cap type,
    ''' compound type, line width and element name. The outline's fill is not part of the
    ''' comparison.
    ''' </summary>
    Private Overloads Function Compare(workOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect, answerOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect) As Boolean
        If workOutline Is Nothing AndAlso answerOutline Is Nothing Then
            Return True
        ElseIf workOutline Is Nothing Then
            Return False
        ElseIf answerOutline Is Nothing Then
            Return False
        End If

        If Not workOutline.Alignment.Value.Equals(answerOutline.Alignment.Value) Then
            Return False
        End If

        If Not workOutline.CapType.Value.Equals(answerOutline.CapType.Value) Then
            Return False
        End If

        If Not workOutline.Compound.Value.Equals(answerOutline.Compound.Value) Then
            Return False
        End If

        If Not workOutline.LineWidth.Value.Equals(answerOutline.LineWidth.Value) Then
            Return False
        End If

        If Not workOutline.XmlQualifiedName.Equals(answerOutline.XmlQualifiedName) Then
            Return False
        End If

        Return True
    End Function

End Class
