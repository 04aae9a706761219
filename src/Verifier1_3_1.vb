Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 【ドキュメント1.3-1】Verifierクラス
''' 問題で指示のあったグラフィックの基本設定答え合わせクラス
''' </summary>
Public Class Verifier1_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The text box is found in both documents by this text, so changing it changes which drawing
    ''' every later check reads.
    ''' </summary>
    Private Const TargetText As String = "バザーのお知らせ"

    ''' <summary>
    ''' Checks run in this order: the first run's colour, shadow and outline, then the anchor's
    ''' horizontal and vertical reference frames, then top-and-bottom wrapping. A missing element on
    ''' the trainee's side returns False.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        '描画オブジェクトの取得
        Dim workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = WorkDocument.GetDrawingByText(TargetText)
        If workDrawing Is Nothing Then
            Return False
        End If
        Dim answerDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = AnswerDocument.GetDrawingByText(TargetText)
        '描画オブジェクト内のグラフィックデータの取得
        Dim workGraphic As DocumentFormat.OpenXml.Drawing.Graphic = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic)().FirstOrDefault()
        If workGraphic Is Nothing Then
            Return False
        End If
        Dim ansGraphic As DocumentFormat.OpenXml.Drawing.Graphic = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Graphic)().FirstOrDefault()
        ' 図の先頭段落のrun要素にrunPropertiesがあればすべて取得する
        ' 同じであれば設定が同じとみなす
        Dim workRun As Run = workGraphic.Descendants(Of Run)().FirstOrDefault()
        If workRun Is Nothing Then
            Return False
        End If
        Dim ansRun As Run = ansGraphic.Descendants(Of Run)().FirstOrDefault()

        If Not Compare(workRun, ansRun) Then
            Return False
        End If

        '描画オブジェクトのアンカーデータの取得
        Dim workAnchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = workDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().FirstOrDefault()
        If workAnchor Is Nothing Then
            Return False
        End If
        Dim ansAnchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = answerDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor)().FirstOrDefault()

        Dim workPosH As DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition = workAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition)().FirstOrDefault()
        If workPosH Is Nothing Then
            Return False
        End If
        Dim ansPosH As DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition = ansAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition)().FirstOrDefault()

        ' Only RelativeFrom is compared, not the offset or alignment, so any position passes as
        ' long as the reference frame matches.
        If Not IsSameVal_OpenXmlSimpleType(workPosH.RelativeFrom, ansPosH.RelativeFrom) Then
            Return False
        End If

        Dim workPosV As DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition = workAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition)().FirstOrDefault()

        If workPosV Is Nothing Then
            Return False
        End If
        Dim ansPosV As DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition = ansAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition)().FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(workPosV.RelativeFrom, ansPosV.RelativeFrom) Then
            Return False
        End If

        ' The trainee's box must use top-and-bottom wrapping; the answer's wrap element is not
        ' read.
        Dim workWrap As DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTopBottom = workAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTopBottom)().FirstOrDefault()
        If workWrap Is Nothing Then
            Return False
        End If
        Return True
    End Function

    '文字色、影、輪郭が同じかどうかを判定する
    Private Function Compare(arg0 As Run, arg1 As Run) As Boolean
        Dim workProp As RunProperties = arg0.Descendants(Of RunProperties)().FirstOrDefault()
        Dim ansProp As RunProperties = arg1.Descendants(Of RunProperties)().FirstOrDefault()
        ' 文字色
        If workProp Is Nothing OrElse ansProp Is Nothing Then
            ' Colour, shadow and outline are all read from these properties, so a run without them
            ' fails outright.
            Return False
        ElseIf workProp.Color IsNot Nothing AndAlso ansProp.Color IsNot Nothing Then 'はじめに存在する段落が解答者とお手本ユーザで違える場合がある。
            ' Colour is compared only when both runs carry one; if either side has no colour
            ' element, this check passes. The hex strings must match exactly, including letter
            ' case.
            If Not workProp.Color.Val.Value.Equals(ansProp.Color.Val.Value) Then
                Return False
            End If
        End If
        '標準の影
        If Not Compare(workProp.Shadow14, ansProp.Shadow14) Then
            Return False
        End If
        '輪郭
        If Not Compare(workProp.TextOutlineEffect, ansProp.TextOutlineEffect) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Two absent shadows count as equal, and one absent shadow fails. Only the attributes listed
    ''' below are compared; any other shadow setting is ignored.
    ''' </summary>
    Private Function Compare(arg0 As DocumentFormat.OpenXml.Office2010.Word.Shadow, arg1 As DocumentFormat.OpenXml.Office2010.Word.Shadow) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        ElseIf arg0 Is Nothing Then
            Return False
        ElseIf arg1 Is Nothing Then
            Return False
        ElseIf Not arg0.Alignment.Value.Equals(arg1.Alignment.Value) Then
            Return False
        ElseIf Not arg0.BlurRadius.Value.Equals(arg1.BlurRadius.Value) Then
            Return False
        ElseIf Not arg0.DistanceFromText.Value.Equals(arg1.DistanceFromText.Value) Then
            Return False
        ElseIf Not arg0.DirectionAngle.Value.Equals(arg1.DirectionAngle.Value) Then
            Return False
        ElseIf Not arg0.XmlQualifiedName.Equals(arg1.XmlQualifiedName) Then
            Return False
        ElseIf arg0.RgbColorModelHex Is Nothing OrElse Not arg0.RgbColorModelHex.Val.Value.Equals(arg1.RgbColorModelHex.Val.Value) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Two absent outlines count as equal, and one absent outline fails. Only these attributes are
    ''' compared, not the outline's child elements.
    ''' </summary>
    Private Function Compare(arg0 As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect, arg1 As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect) As Boolean
        If arg0 Is Nothing AndAlso arg1 Is Nothing Then
            Return True
        ElseIf arg0 Is Nothing Then
            Return False
        ElseIf arg1 Is Nothing Then
            Return False
        ElseIf Not arg0.Alignment.Value.Equals(arg1.Alignment.Value) Then
            Return False
        ElseIf Not arg0.CapType.Value.Equals(arg1.CapType.Value) Then
            Return False
        ElseIf Not arg0.Compound.Value.Equals(arg1.Compound.Value) Then
            Return False
        ElseIf Not arg0.LineWidth.Value.Equals(arg1.LineWidth.Value) Then
            Return False
        ElseIf Not arg0.XmlQualifiedName.Equals(arg1.XmlQualifiedName) Then
            Return False
        End If
        Return True
    End Function

End Class
