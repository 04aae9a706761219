' Grades one task by finding, in both the work and the answer document, the drawing tied to a
' fixed text, then checking its text styling and its anchored layout. VerifyInner walks down from
' each drawing to its first Graphic and first Run and hands the two runs to Compare; it then reads
' the Anchor's position and wrap children. The three Compare overloads are chosen by argument
' type: the Run version checks color itself and passes shadow and outline to the other two. Each
' check returns False at the first mismatch or at a missing work-side element, so True means every
' check passed.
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
    ''' Passed to GetDrawingByText on both documents, so the same drawing is looked up in each.
    ''' </summary>
    Private Const TargetText As String = "バザーのお知らせ"

    ''' <summary>
    ''' Checks run in a fixed order (run styling, horizontal reference, vertical reference, then
    ''' wrap), and the first failure ends the method without reading the rest.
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

        ' Only the RelativeFrom attribute is compared, so the reference frame must match while the
        ' offset or alignment inside the position element is not examined.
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

        ' The work anchor only needs a WrapTopBottom child to exist; none of its attributes are
        ' compared with the answer.
        Dim workWrap As DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTopBottom = workAnchor.Elements(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.WrapTopBottom)().FirstOrDefault()
        If workWrap Is Nothing Then
            Return False
        End If
        Return True
    End Function

    '文字色、影、輪郭が同じかどうかを判定する
    Private Function Compare(workRun As Run, ansRun As Run) As Boolean
        ' The first RunProperties found in each run's subtree supplies all three settings compared
        ' below.
        Dim workProp As RunProperties = workRun.Descendants(Of RunProperties)().FirstOrDefault()
        Dim ansProp As RunProperties = ansRun.Descendants(Of RunProperties)().FirstOrDefault()
        ' 文字色
        If workProp Is Nothing OrElse ansProp Is Nothing Then
            Return False
        ElseIf workProp.Color IsNot Nothing AndAlso ansProp.Color IsNot Nothing Then 'はじめに存在する段落が解答者とお手本ユーザで違える場合がある。
            ' Color is compared only when both runs set it; if either omits it, this check passes
            ' and the shadow and outline checks still run.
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

    Private Function Compare(workShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow, ansShadow As DocumentFormat.OpenXml.Office2010.Word.Shadow) As Boolean
        ' Absent on both sides counts as a match, so a run with no shadow matches an answer with
        ' no shadow; absent on one side only returns False.
        If workShadow Is Nothing AndAlso ansShadow Is Nothing Then
            Return True
        ElseIf workShadow Is Nothing Then
            Return False
        ElseIf ansShadow Is Nothing Then
            Return False
        ElseIf Not workShadow.Alignment.Value.Equals(ansShadow.Alignment.Value) Then
            Return False
        ElseIf Not workShadow.BlurRadius.Value.Equals(ansShadow.BlurRadius.Value) Then
            Return False
        ElseIf Not workShadow.DistanceFromText.Value.Equals(ansShadow.DistanceFromText.Value) Then
            Return False
        ElseIf Not workShadow.DirectionAngle.Value.Equals(ansShadow.DirectionAngle.Value) Then
            Return False
        ElseIf Not workShadow.XmlQualifiedName.Equals(ansShadow.XmlQualifiedName) Then
            Return False
        ElseIf workShadow.RgbColorModelHex Is Nothing OrElse Not workShadow.RgbColorModelHex.Val.Value.Equals(ansShadow.RgbColorModelHex.Val.Value) Then
            Return False
        End If
        Return True
    End Function

    Private Function Compare(workOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect, ansOutline As DocumentFormat.OpenXml.Office2010.Word.TextOutlineEffect) As Boolean
        ' Same presence rule as the shadow comparison: both absent matches, one absent fails.
        If workOutline Is Nothing AndAlso ansOutline Is Nothing Then
            Return True
        ElseIf workOutline Is Nothing Then
            Return False
        ElseIf ansOutline Is Nothing Then
            Return False
        ElseIf Not workOutline.Alignment.Value.Equals(ansOutline.Alignment.Value) Then
            Return False
        ElseIf Not workOutline.CapType.Value.Equals(ansOutline.CapType.Value) Then
            Return False
        ElseIf Not workOutline.Compound.Value.Equals(ansOutline.Compound.Value) Then
            Return False
        ElseIf Not workOutline.LineWidth.Value.Equals(ansOutline.LineWidth.Value) Then
            Return False
        ElseIf Not workOutline.XmlQualifiedName.Equals(ansOutline.XmlQualifiedName) Then
            Return False
        End If
        Return True
    End Function

End Class
