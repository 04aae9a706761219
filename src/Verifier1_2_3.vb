' Checks a SmartArt colour task by comparing the work document's diagram colour definitions with
' the answer document's. VerifyInner needs exactly one diagram colours part in the work document
' and a matching colour transform category type. It then passes the style labels "node0" and
' "node1" to IsSameSchemaClrNames. That method reduces each label's fill colour list to its
' distinct scheme colour values through PickSchemeColorValues and accepts the label when both
' sides hold the same set, in any order.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 模擬試験(1) Word : 問題1-2-3
''' </summary>
Public Class Verifier1_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <see cref="AbstractVerifier.VerifyInner()"/>
    Protected Overrides Function VerifyInner() As Boolean
        ' Zero parts means no diagram colours are present, and more than one leaves the
        ' FirstOrDefault below ambiguous, so both cases fail.
        If WorkDocument.Document.MainDocumentPart.DiagramColorsParts.Count <> 1 Then
            Return False
        End If

        Dim workColorsPart = WorkDocument.Document.MainDocumentPart.DiagramColorsParts.FirstOrDefault
        Dim answerColorsPart = AnswerDocument.Document.MainDocumentPart.DiagramColorsParts.FirstOrDefault

        If workColorsPart Is Nothing Then
            Return False
        End If

        Dim workColorTransformCategory = workColorsPart.RootElement.Descendants(Of ColorTransformCategory).FirstOrDefault
        If workColorTransformCategory Is Nothing Then
            Return False
        End If
        Dim answerColorTransformCategory = answerColorsPart.RootElement.Descendants(Of ColorTransformCategory).FirstOrDefault

        ' Typeが編集されている場合は無効
        If Not IsSameVal_OpenXmlSimpleType(workColorTransformCategory.Type, answerColorTransformCategory.Type) Then
            Return False
        End If

        If Not IsSameSchemaClrNames(workColorsPart, answerColorsPart, "node0") Then
            Return False
        End If

        If Not IsSameSchemaClrNames(workColorsPart, answerColorsPart, "node1") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Office2016色パターンVer1における色の選択と組み合わせを同一とみなす判定を行う。
    ''' </summary>
    ''' <param name="workPart"></param>
    ''' <param name="answerPart"></param>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Private Function IsSameSchemaClrNames(workPart As DiagramColorsPart, answerPart As DiagramColorsPart, name As String) As Boolean
        ' Only the first style label whose name attribute equals the given name is used on each
        ' side.
        Dim workStyleLabel = workPart.RootElement.Descendants(Of ColorTransformStyleLabel).Where(Function(sl) name.Equals(CStr(sl.Name))).FirstOrDefault
        Dim answerStyleLabel = answerPart.RootElement.Descendants(Of ColorTransformStyleLabel).Where(Function(sl) name.Equals(CStr(sl.Name))).FirstOrDefault

        Dim workFillColorList = workStyleLabel.Elements(Of FillColorList).FirstOrDefault
        Dim answerFillColorList = answerStyleLabel.Elements(Of FillColorList).FirstOrDefault

        If workFillColorList Is Nothing Then
            Return False
        End If
        If answerFillColorList Is Nothing Then
            Return False
        End If
        ' Comparing child element counts first rejects lists of different length even when their
        ' distinct colours agree, so repeated colours still matter at this step.
        If workFillColorList.Count <> answerFillColorList.Count Then
            Return False
        End If

        Dim workColorList = PickSchemeColorValues(workFillColorList)
        Dim answerColorList = PickSchemeColorValues(answerFillColorList)

        ' 色の数が一致していない場合はNG
        If workColorList.Count <> answerColorList.Count Then
            Return False
        End If

        ' Equal counts plus one-way containment of distinct values means the two sets are
        ' identical. For example, work accent1, accent2, accent1 becomes accent1, accent2, and
        ' answer accent2, accent1, accent2 becomes accent2, accent1. Both pass the child count
        ' check (3 and 3), this count (2 and 2) and the loop.
        For Each col As SchemeColorValues In workColorList
            If Not answerColorList.Contains(col) Then
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' 色の選択を行う。但し、色の組み合わせは考慮しない。
    ''' </summary>
    ''' <param name="fillColorList"></param>
    ''' <returns></returns>
    Private Function PickSchemeColorValues(fillColorList As FillColorList) As List(Of SchemeColorValues)
        ' Keeps the first occurrence of each value in document order, so the result has no
        ' duplicates. Children that are not scheme colours are ignored.
        Dim schemeColors = New List(Of SchemeColorValues)
        fillColorList.Elements(Of SchemeColor)().ToList() _
            .ForEach(Sub(sc)
                         If Not schemeColors.Contains(sc.Val) Then
                             schemeColors.Add(sc.Val)
                         End If
                     End Sub)
        Return schemeColors
    End Function

End Class
