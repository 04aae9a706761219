' Checks bulleted paragraphs in the work document. VerifyInner finds four paragraphs in
' TargetTexts order and requires each one to use a picture bullet whose image title matches
' NumPicBulletTitle. VerifyInnerMistake finds paragraphs from mistakesTexts and requires that they
' carry no numbering. HasNumPicBulletTitle follows numbering id to numbering instance, abstract
' numbering, first level, picture bullet and VML image data.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Vml

Public Class Verifier3_6_3
    Inherits Mos2016.Core.AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' A VB Like pattern: "Leaf_bp" followed by any characters, so "Leaf_bp12" and "Leaf_bp" both
    ''' match.
    ''' </summary>
    Private Const NumPicBulletTitle As String = "Leaf_bp*"

    Private ReadOnly Property TargetTexts() As List(Of String)
        Get
            Static targetTextList As List(Of String)
            If targetTextList Is Nothing Then
                targetTextList = New List(Of String)()
                targetTextList.Add("本館")
                targetTextList.Add("別館")
                targetTextList.Add("バンガロー")
                targetTextList.Add("テント")
            End If
            Return targetTextList
        End Get
    End Property

    Private ReadOnly Property mistakesTexts() As List(Of String)
        Get
            Static mistakeTextList As List(Of String)
            If mistakeTextList Is Nothing Then
                mistakeTextList = New List(Of String)()
                mistakeTextList.Add("宿泊施設")
                mistakeTextList.Add("大浴場×2、食堂、娯楽室")
                mistakeTextList.Add("中浴場×2、小浴場×4、娯楽室")
                mistakeTextList.Add("キッチン、トイレ（浴場は本館または別館を利用）")
                mistakeTextList.Add("屋内施設")
            End If
            Return mistakeTextList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim paragraphs As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs()
        Dim targetCount As Integer = 0
        Dim targetParagraphs As New List(Of Paragraph)()

        For Each workParagraph As Paragraph In paragraphs
            ' targetCount moves forward only on a whole-text match, so the texts must appear in
            ' list order. A paragraph "別館" before any "本館" is skipped.
            If TargetTexts(targetCount).Equals(workParagraph.InnerText) Then
                targetCount += 1
                targetParagraphs.Add(workParagraph)
            End If

            ' Stopping here also keeps TargetTexts(targetCount) from being indexed past its last
            ' entry on the next paragraph.
            If targetCount = TargetTexts.Count Then Exit For
        Next

        ' 箇条書きの数が同じでない場合
        If Not targetParagraphs.Count = TargetTexts.Count Then Return False

        For Each targetParagraph As Paragraph In targetParagraphs
            ' The null-conditional chain gives Nothing when the paragraph has no properties or no
            ' numbering properties.
            Dim numberingId As NumberingId = targetParagraph.ParagraphProperties?.NumberingProperties?.NumberingId
            If numberingId Is Nothing Then Return False

            ' 箇条書きのタイトルが任意の文言でない場合
            If Not HasNumPicBulletTitle(numberingId) Then Return False
        Next

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim paragraphs As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs()
        Dim targetCount As Integer = 0
        Dim targetParagraphs As New List(Of Paragraph)()

        For Each workParagraph As Paragraph In paragraphs
            ' Only the first four mistake texts are sought, because the exit and count checks use
            ' TargetTexts.Count (4). The fifth entry is never reached.
            If mistakesTexts(targetCount).Equals(workParagraph.InnerText) Then
                targetCount += 1
                targetParagraphs.Add(workParagraph)
            End If

            If targetCount = TargetTexts.Count Then Exit For
        Next

        ' 箇条書きの数が同じでない場合
        If Not targetParagraphs.Count = TargetTexts.Count Then Return False

        For Each targetParagraph As Paragraph In targetParagraphs
            ' Any NumberingId anywhere inside the paragraph counts, not only one in its paragraph
            ' properties.
            Dim numberingId As NumberingId = targetParagraph.Descendants(Of NumberingId)().FirstOrDefault()

            ' NumberingIdを格納している場合
            If Not numberingId Is Nothing Then Return False
        Next

        Return True
    End Function

    Private Function HasNumPicBulletTitle(ByVal numberingId As NumberingId) As Boolean

        Dim numberingInstance As NumberingInstance = WorkDocument.GetNumberingInstance(numberingId)
        Dim abstractNum As AbstractNum = WorkDocument.GetAbstractNum(numberingInstance.AbstractNumId)
        ' Only the first Level of the abstract numbering is examined, so bullets defined on deeper
        ' levels do not affect the result.
        Dim level As Level = abstractNum.Elements(Of Level)().FirstOrDefault()

        Dim levelPictureBulletId As LevelPictureBulletId = level.LevelPictureBulletId
        If levelPictureBulletId Is Nothing Then Return False
        Dim numberingPictureBullet As NumberingPictureBullet = WorkDocument.GetNumberingPictureBullet(level.LevelPictureBulletId.Val)
        Dim imageData As ImageData = numberingPictureBullet.Descendants(Of ImageData)().FirstOrDefault()
        ' The image data title from the picture bullet's VML is the value matched against the
        ' pattern.
        Dim workTitle As String = imageData.Title.Value

        Return workTitle Like NumPicBulletTitle
    End Function

End Class
