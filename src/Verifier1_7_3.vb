' Checks that a rounded-rectangle shape's text box in the work document matches the answer
' document paragraph by paragraph, both in its text and in the formatting of each paragraph mark.
' GetRectangleDrawing finds the shape in each document, and VerifyInner walks the two text boxes
' in parallel, failing at the first difference. VerifyInnerMistake separately requires that any
' paragraph whose text is one of TargetTexts sits inside a text box.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DOCX = DocumentFormat.OpenXml
Imports Wordprocessing = DocumentFormat.OpenXml.Wordprocessing
Imports Drawing = DocumentFormat.OpenXml.Drawing

Public Class Verifier1_7_3
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Each entry is matched against a whole paragraph text with exact equality, so a paragraph
    ''' only counts when its text is identical to an entry, including the trailing space in the last
    ''' one.
    ''' </summary>
    Private ReadOnly TargetTexts As New List(Of String)({"和阿土ビジネススクール", "電話番号0120-00-xxxx", "EmailToiawase@example.com "})

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every direct child paragraph of the two text boxes agrees; if both
    ''' text boxes hold no paragraphs, the loop never runs and the result is True.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' テキストボックスを取得
        Dim workTextBox As Wordprocessing.Drawing = GetRectangleDrawing(WorkDocument)

        ' テキストボックスがない場合
        If workTextBox Is Nothing Then
            Return False
        End If

        ' テキストボックスを取得
        Dim answerTextBox As Wordprocessing.Drawing = GetRectangleDrawing(AnswerDocument)

        ' テキストボックスを取得
        Dim workTextboxContent As Wordprocessing.TextBoxContent = workTextBox.Descendants(Of Wordprocessing.TextBoxContent)().FirstOrDefault()

        ' テキストボックスがない場合
        If workTextboxContent Is Nothing Then
            Return False
        End If

        Dim answerTextboxContent As Wordprocessing.TextBoxContent = answerTextBox.Descendants(Of Wordprocessing.TextBoxContent)().FirstOrDefault()

        ' Only direct child paragraphs are counted, so paragraphs nested deeper, such as inside a
        ' table in the text box, are not compared; equal counts let the loop below pair paragraphs
        ' by position.
        If workTextboxContent.Elements(Of Wordprocessing.Paragraph)().Count <> answerTextboxContent.Elements(Of Wordprocessing.Paragraph)().Count Then
            Return False
        End If

        Dim loopNum As Integer

        ' Paragraph i of the work text box is paired with paragraph i of the answer text box, and
        ' each ElementAtOrDefault call enumerates the children again from the start.
        For loopNum = 0 To workTextboxContent.Elements(Of Wordprocessing.Paragraph)().Count - 1

            ' テキストボックス内のテキスト要素を取得
            Dim workParagraph As Wordprocessing.Paragraph = workTextboxContent.Elements(Of Wordprocessing.Paragraph)().ElementAtOrDefault(loopNum)

            ' テキストボックス内のテキスト要素を取得
            Dim answerParagraph As Wordprocessing.Paragraph = answerTextboxContent.Elements(Of Wordprocessing.Paragraph)().ElementAtOrDefault(loopNum)

            ' 段落のテキストが一致しない場合
            If Not answerParagraph.InnerText.Equals(workParagraph.InnerText) Then
                Return False
            End If

            ' A missing ParagraphProperties or ParagraphMarkRunProperties on the work side fails
            ' the check outright, whatever the answer paragraph holds.
            Dim workPprop As Wordprocessing.ParagraphProperties = workParagraph.ParagraphProperties

            ' 段落のプロパティがない場合
            If workPprop Is Nothing Then
                Return False
            End If

            Dim answerPprop As Wordprocessing.ParagraphProperties = answerParagraph.ParagraphProperties

            Dim workRpr As Wordprocessing.ParagraphMarkRunProperties = workPprop.ParagraphMarkRunProperties

            ' 段落のランプロパティがない場合
            If workRpr Is Nothing Then
                Return False
            End If

            Dim answerRpr As Wordprocessing.ParagraphMarkRunProperties = answerPprop.ParagraphMarkRunProperties

            ' Each property is taken as the first matching child of the paragraph mark's run
            ' properties, so formatting applied only to individual runs is not examined here.
            If Not IsSameVal_OpenXmlLeafElement(workRpr.Elements(Of Wordprocessing.RunStyle)().FirstOrDefault(), answerRpr.Elements(Of Wordprocessing.RunStyle)().FirstOrDefault()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(workRpr.Elements(Of Wordprocessing.Italic)().FirstOrDefault(), answerRpr.Elements(Of Wordprocessing.Italic)().FirstOrDefault()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(workRpr.Elements(Of Wordprocessing.ItalicComplexScript)().FirstOrDefault(), answerRpr.Elements(Of Wordprocessing.ItalicComplexScript)().FirstOrDefault()) Then
                Return False
            End If

            ' 【色の比較】

            If Not IsSameVal_OpenXmlLeafElement(workRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault(), answerRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault()) Then
                Return False
            End If

            ' 色が設定されていない場合、以降確認する必要はない
            '  色の設定がない場合、アンサーファイルに属性が設定されているかは確認しない
            If answerRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault() IsNot Nothing Then

                ' テーマの色が一致しない場合
                If Not IsSameVal_OpenXmlSimpleType(workRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault().ThemeColor, answerRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault().ThemeColor) Then
                    Return False
                End If

                ' テーマの色合いが一致しない場合
                If Not IsSameVal_OpenXmlSimpleType(workRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault().ThemeTint, answerRpr.Elements(Of Wordprocessing.Color)().FirstOrDefault().ThemeTint) Then
                    Return False
                End If

            End If

            ' 【文字列のサイズの比較】

            If Not IsSameVal_OpenXmlLeafElement(workRpr.Elements(Of Wordprocessing.FontSize)().FirstOrDefault(), answerRpr.Elements(Of Wordprocessing.FontSize)().FirstOrDefault()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(workRpr.Elements(Of Wordprocessing.FontSizeComplexScript)().FirstOrDefault(), answerRpr.Elements(Of Wordprocessing.FontSizeComplexScript)().FirstOrDefault()) Then
                Return False
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Scans every paragraph of the work document and fails as soon as one whose text equals an
    ''' entry of TargetTexts has no TextBoxContent ancestor; other paragraphs are ignored, so a
    ''' document containing none of the texts passes.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' 対象の文字列がテキストボックス内にあるか確認
        For Each wDocParagraph As WordprocessingDocument.ParagraphWrapper In WorkDocument.Paragraphs
            If TargetTexts.Contains(wDocParagraph.Text) Then
                If wDocParagraph.Source.Ancestors(Of Wordprocessing.TextBoxContent)().Count = 0 Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 角丸四角形(図形の種類)のオブジェクトを取得します。
    ''' </summary>
    ''' <param name="document">WordprocessingDocumentオブジェクト</param>
    Private Function GetRectangleDrawing(ByVal document As WordprocessingDocument) As Wordprocessing.Drawing

        ' Searches every Drawing under the body in document order and returns the first one whose
        ' geometry anywhere below it uses the rounded-rectangle preset, or Nothing when there is
        ' none.
        For Each drawingElement As Wordprocessing.Drawing In document.Body.Descendants(Of Wordprocessing.Drawing)()

            ' Drawings with no PresetGeometry, or with only other preset shapes, reach Continue
            ' For and are passed over.
            Dim presetSource As Drawing.PresetGeometry = drawingElement.Descendants(Of Drawing.PresetGeometry)().Where(Function(p) p.Preset.Value = Drawing.ShapeTypeValues.RoundRectangle).FirstOrDefault()

            If presetSource Is Nothing Then
                Continue For
            End If

            Return drawingElement

        Next
        Return Nothing

    End Function
End Class
