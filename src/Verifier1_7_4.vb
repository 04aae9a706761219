' Checks that the work document starts with a cover page taken from the building-block gallery and
' that the cover carries the right title. VerifyInner requires a content control as the body's
' very first element, with the gallery "Cover Pages" and a unique document part. It then checks
' the size of the control's first drawing extent against fixed values. Finally it compares the
' title, falling back to the text inside the cover's title control when the document-level title
' does not match the answer.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DOCX = DocumentFormat.OpenXml
Imports Wordprocessing = DocumentFormat.OpenXml.Wordprocessing
Imports Drawing = DocumentFormat.OpenXml.Drawing

Public Class Verifier1_7_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' 表紙のコントロールを取得
        Dim workControl As Wordprocessing.SdtBlock = WorkDocument.Body.Elements(Of Wordprocessing.SdtBlock)().FirstOrDefault()

        If workControl Is Nothing Then
            Return False
        End If


        ' 先頭にあるか確認
        If WorkDocument.Body.ChildElements.IndexOf(workControl) <> 0 Then
            Return False
        End If

        ' コントロールのプロパティを取得
        Dim workProp As Wordprocessing.SdtProperties = workControl.Elements(Of Wordprocessing.SdtProperties)().FirstOrDefault()

        ' ギャラリーの設定があり、ギャラリーで「表紙」が選択されているか確認
        If workProp Is Nothing OrElse workProp.Descendants(Of Wordprocessing.DocPartGallery)().FirstOrDefault() Is Nothing Then
            Return False
        End If
        If Not "Cover Pages".Equals(workProp.Descendants(Of Wordprocessing.DocPartGallery)().FirstOrDefault().Val.Value) Then
            Return False
        End If

        ' ドキュメントパーツが一意に設定されているか
        If workProp.Descendants(Of Wordprocessing.DocPartUnique)().FirstOrDefault() Is Nothing Then
            Return False
        End If

        ' 表紙のサイズを取得
        Dim workExtent As Drawing.Wordprocessing.Extent = workControl.Descendants(Of Drawing.Wordprocessing.Extent)().FirstOrDefault()
        If Not IsSameVal_OpenXmlSimpleType(workExtent.Cx, New DocumentFormat.OpenXml.Int64Value(2797810L), 20000) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workExtent.Cy, New DocumentFormat.OpenXml.Int64Value(268605L), 20000) Then
            Return False
        End If

        Dim workTitle As String = WorkDocument.Title
        Dim answerTitle As String = AnswerDocument.Title

        ' タイトル文字がNULL、またはアンサーファイルと異なっているか
        If workTitle Is Nothing OrElse Not String.Equals(answerTitle, workTitle) Then

            ' タイトル欄を取得
            Dim workTextboxContent As Wordprocessing.TextBoxContent = workControl.Descendants(Of Wordprocessing.TextBoxContent)().Where(Function(txbxContent As Wordprocessing.TextBoxContent) txbxContent.Descendants(Of Wordprocessing.SdtAlias)().Where(Function(sdtAlias As Wordprocessing.SdtAlias) sdtAlias.Val IsNot Nothing AndAlso String.Equals(sdtAlias.Val.Value, "タイトル")).Count = 1).FirstOrDefault()

            If workTextboxContent Is Nothing Then
                Return False
            End If

            ' タイトル欄のプロパティを取得
            Dim workTitleProp As Wordprocessing.SdtProperties = workTextboxContent.Descendants(Of Wordprocessing.SdtAlias)().Where(Function(sdtAlias As Wordprocessing.SdtAlias) sdtAlias.Val IsNot Nothing AndAlso String.Equals(sdtAlias.Val.Value, "タイトル")).FirstOrDefault().Ancestors(Of Wordprocessing.SdtProperties)().FirstOrDefault()

            ' Joins every Text below the title control's element, which is the parent of its
            ' properties, so a title split across several runs is rebuilt into one string before
            ' the comparison.
            Dim workTexts As IEnumerable(Of Wordprocessing.Text) = workTitleProp.Parent.Descendants(Of Wordprocessing.Text)()

            Dim actualTitle As String = String.Empty

            For Each workText As Wordprocessing.Text In workTexts
                actualTitle += workText.Text
            Next

            If String.IsNullOrEmpty(actualTitle) Then
                Return False
            End If

            Return String.Equals(answerTitle, actualTitle)
        End If

        Return True

    End Function

End Class
