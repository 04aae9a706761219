' Grades the text wrapping and placement of the picture named by targetPictureName, using only the
' work document. VerifyInner first requires square, through or tight wrapping with text on both
' sides, and rejects top-and-bottom wrapping. It then uses the first text in the drawing's
' paragraph to choose one of two accepted anchor paragraphs. Each anchor has outer and inner
' rectangles and a vertical range, kept in shared fields that read-only properties build lazily.
' IsCheckedDrawingPosition tests the drawing's position against them.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_5

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>含まれるテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const 金継ぎの歴史paragraph = "金継ぎの歴史"

    ''' <summary>含まれるテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const 足利義満paragraph = "金継ぎの歴史は、足利義満時代が始まりと言われています。"

    ''' <summary>設定対象の図：図の書式</summary>
    ''' <remarks>因子：図の書式</remarks>
    Private Const targetPictureName = "金継ぎ後の皿.jpg"

    ''' <summary>金継ぎの歴史段落設定（外部）</summary>
    Private Shared _金継ぎの歴史段落外 As System.Drawing.Rectangle
    Private ReadOnly Property 金継ぎの歴史段落外 As System.Drawing.Rectangle
        Get
            ' Shared fields hold one value for every instance. An empty Rectangle marks a field as
            ' not yet built, and the nonzero bounds below never produce one, so each field is
            ' built once on first read.
            If _金継ぎの歴史段落外.IsEmpty Then
                ' FromLTRB gives X = -851535, Y = 358140, Width = 533400 and Height = 171450.
                ' Contains later includes the left and top edges and excludes the right and bottom
                ' edges.
                _金継ぎの歴史段落外 = System.Drawing.Rectangle.FromLTRB(-851535, 358140, -318135, 529590)
            End If
            Return _金継ぎの歴史段落外
        End Get
    End Property

    ''' <summary>金継ぎの歴史段落設定（内部）</summary>
    Private Shared _金継ぎの歴史段落内 As System.Drawing.Rectangle
    Private ReadOnly Property 金継ぎの歴史段落内 As System.Drawing.Rectangle
        Get
            If _金継ぎの歴史段落内.IsEmpty Then
                ' Its left edge equals the outer rectangle's right edge, so the two rectangles
                ' together cover x from -851535 up to 339090 without a gap, over different
                ' vertical extents.
                _金継ぎの歴史段落内 = System.Drawing.Rectangle.FromLTRB(-318135, 358140, 339090, 453390)
            End If
            Return _金継ぎの歴史段落内
        End Get
    End Property

    ''' <summary>足利義満段落設定（外部）</summary>
    Private Shared _足利義満段落外 As System.Drawing.Rectangle
    Private ReadOnly Property 足利義満段落外 As System.Drawing.Rectangle
        Get
            If _足利義満段落外.IsEmpty Then
                _足利義満段落外 = System.Drawing.Rectangle.FromLTRB(-880110, 129540, -803910, 224790)
            End If
            Return _足利義満段落外
        End Get
    End Property

    ''' <summary>足利義満段落設定（内部）</summary>
    Private Shared _足利義満段落内 As System.Drawing.Rectangle
    Private ReadOnly Property 足利義満段落内 As System.Drawing.Rectangle
        Get
            If _足利義満段落内.IsEmpty Then
                ' Unlike the pair above, this outer and inner pair is separated horizontally,
                ' leaving x from -803910 up to -3810 outside both.
                _足利義満段落内 = System.Drawing.Rectangle.FromLTRB(-3810, 5715, 339090, 224790)
            End If
            Return _足利義満段落内
        End Get
    End Property

    ''' <summary>PositionVのレンジ 金継歴史</summary>
    Private Shared _金継ぎの歴史PositionVRange As List(Of Integer)
    Private ReadOnly Property 金継ぎの歴史PositionVRange As List(Of Integer)
        Get
            ' Element 0 is the lower bound and element 1 the upper bound. Here they equal the top
            ' and bottom of the inner rectangle.
            If _金継ぎの歴史PositionVRange Is Nothing Then
                _金継ぎの歴史PositionVRange = New List(Of Integer)
                _金継ぎの歴史PositionVRange.Add(358140)
                _金継ぎの歴史PositionVRange.Add(453390)
            End If
            Return _金継ぎの歴史PositionVRange
        End Get
    End Property

    ''' <summary>PositionVのレンジ 足利義満</summary>
    Private Shared _足利義満PositionVRange As List(Of Integer)
    Private ReadOnly Property 足利義満PositionVRange As List(Of Integer)
        Get
            If _足利義満PositionVRange Is Nothing Then
                _足利義満PositionVRange = New List(Of Integer)
                _足利義満PositionVRange.Add(-3810)
                _足利義満PositionVRange.Add(139065)
            End If
            Return _足利義満PositionVRange
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workDrawing = WorkDocument.GetDrawing(targetPictureName)
        If workDrawing Is Nothing Then
            Return False
        End If

        '因子1：図の書式
        Dim workWrapTopBottom = workDrawing.Descendants(Of WrapTopBottom).FirstOrDefault
        ' Top-and-bottom wrapping is rejected first, even if another wrap element is also present.
        If workWrapTopBottom IsNot Nothing Then
            Return False
        End If
        Dim workWrapSquare = workDrawing.Descendants(Of WrapSquare).FirstOrDefault
        ' Wrap kinds are tried in the order square, through, tight. The first one found decides,
        ' and its WrapText must be BothSides.
        If workWrapSquare Is Nothing Then
            Dim workWrapThrough = workDrawing.Descendants(Of WrapThrough).FirstOrDefault
            If workWrapThrough Is Nothing Then
                Dim workWrapTight = workDrawing.Descendants(Of WrapTight).FirstOrDefault
                If workWrapTight Is Nothing Then
                    Return False
                Else
                    If Not workWrapTight.WrapText.Value = WrapTextValues.BothSides Then
                        Return False
                    End If
                End If
            Else
                If Not workWrapThrough.WrapText.Value = WrapTextValues.BothSides Then
                    Return False
                End If
            End If
        Else
            If Not workWrapSquare.WrapText.Value = WrapTextValues.BothSides Then
                Return False
            End If
        End If

        '因子2,3：図の位置
        Dim workParagraph = workDrawing.Ancestors(Of Paragraph).FirstOrDefault
        If workParagraph Is Nothing Then
            Return False
        End If

        ' Only the first Text element of the paragraph is compared, and it must equal a constant
        ' exactly. Text split across runs, or text that only starts with a constant, matches
        ' neither and fails.
        Dim workText = workParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text).FirstOrDefault
        If workText Is Nothing Then
            Return False
        ElseIf workText.Text Is Nothing Then
            Return False
        End If
        ' The matched text decides which rectangles and which vertical range are passed on.
        If workText.Text.Equals(金継ぎの歴史paragraph) Then
            If Not IsCheckedDrawingPosition(workDrawing, 金継ぎの歴史段落外, 金継ぎの歴史段落内, 金継ぎの歴史PositionVRange) Then
                Return False
            End If
        ElseIf workText.Text.Equals(足利義満paragraph) Then
            If Not IsCheckedDrawingPosition(workDrawing, 足利義満段落外, 足利義満段落内, 足利義満PositionVRange) Then
                Return False
            End If
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>図の位置が指定範囲内かをチェックする</summary>
    Private Function IsCheckedDrawingPosition(drawing As DocumentFormat.OpenXml.Wordprocessing.Drawing, outerRectangle As System.Drawing.Rectangle, innerRectangle As System.Drawing.Rectangle, positionVRange As List(Of Integer)) As Boolean
        Dim hPosition = drawing.Descendants(Of HorizontalPosition).FirstOrDefault
        If hPosition Is Nothing Then
            Return False
        End If
        Dim vPosition = drawing.Descendants(Of VerticalPosition).FirstOrDefault
        If vPosition Is Nothing Then
            Return False
        End If
        'PositionV単純が0のときであり、PositionH単純が設定されている場合
        If hPosition.HorizontalAlignment IsNot Nothing Then
            ' When the horizontal position uses an alignment, only left alignment is accepted and
            ' the rectangles are ignored. The vertical offset alone is checked against
            ' positionVRange, with both bounds included.
            If Not hPosition.HorizontalAlignment.Text.Equals("left") Then
                Return False
            End If
            If vPosition.PositionOffset Is Nothing Then
                Return False
            End If
            Dim positionV = Integer.Parse(vPosition.PositionOffset.Text)
            ' In both ranges defined here the first element is smaller, so this branch applies.
            ' For 足利義満PositionVRange, an offset of 0 passes and 139066 fails.
            If positionVRange(0) < positionVRange(1) Then
                If positionV < positionVRange(0) OrElse positionVRange(1) < positionV Then
                    Return False
                End If
            Else
                If positionVRange(1) < positionV OrElse positionV < positionVRange(0) Then
                    Return False
                End If
            End If
            Return True
            'PositionV単純とPositionH単純が設定されている場合
        Else
            ' With a horizontal offset instead, the two offsets form a point that must lie in the
            ' outer or the inner rectangle.
            If hPosition.PositionOffset IsNot Nothing Then
                Dim positionH = Integer.Parse(hPosition.PositionOffset.Text)
                If vPosition.PositionOffset Is Nothing Then
                    Return False
                End If
                Dim positionV = Integer.Parse(vPosition.PositionOffset.Text)
                Dim positionPoint = New System.Drawing.Point(positionH, positionV)
                ' Example with the 金継ぎの歴史 rectangles: the point (-400000, 400000) is inside the
                ' outer rectangle and passes. The point (0, 500000) fails, because y is past the
                ' inner bottom of 453390 and x is past the outer right edge of -318135.
                If Not outerRectangle.Contains(positionPoint) AndAlso Not innerRectangle.Contains(positionPoint) Then
                    Return False
                End If
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Class
