' Grades the header parts of the work document against the answer document. VerifyInner pairs
' header parts by position and passes each pair to IsSameHeader. IsSameHeader compares the first
' paragraph's properties, its SdtRun count, its first plain Run and then every SdtRun in order,
' using IsSameParagraphProperties, IsSameParagraphRun and IsSameSdtRun. Each helper returns False
' at the first difference and treats an element missing on both sides as a match.
' VerifyInnerMistake looks only at the work document's footers.
Imports System.Linq
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing


''' <summary>
''' 問32の検定。
''' </summary>
Public Class Verifier3_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Succeeds only when both documents have the same number of header parts and each pair at the
    ''' same index matches. With no header parts on either side the loop never runs and the result
    ''' is True. For example, 2 work headers against 3 answer headers fail on the count before any
    ''' content is read.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workHeaderParts = WorkDocument.Document.MainDocumentPart.HeaderParts
        Dim answerHeaderParts = AnswerDocument.Document.MainDocumentPart.HeaderParts

        '作業、解答ファイルのヘッダー数確認
        If workHeaderParts.Count <> answerHeaderParts.Count Then Return False

        '一致するか確認
        For idx = 0 To workHeaderParts.Count - 1
            ' Pairing is by index in HeaderParts, so the same headers listed in a different order
            ' count as a mismatch.
            Dim workHeader = workHeaderParts(idx)
            Dim answerHeader = answerHeaderParts(idx)
            If Not IsSameHeader(workHeader, answerHeader) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads only the work document: the result is True when it has no footer part at all, whatever
    ''' the answer document holds.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        If WorkDocument.Document.MainDocumentPart.FooterParts.Count = 0 Then Return True
        Return False
    End Function

    Private Function IsSameHeader(ByVal workHeaderPart As HeaderPart, _
                                  ByVal answerHeaderPart As HeaderPart) As Boolean

        ' Xor is True exactly when one side has a Header and the other does not, which is an
        ' immediate mismatch. The next line accepts the case where both lack one, so the code
        ' below has a Header on each side.
        If (workHeaderPart.Header Is Nothing) Xor (answerHeaderPart.Header Is Nothing) Then Return False
        If workHeaderPart.Header Is Nothing AndAlso answerHeaderPart.Header Is Nothing Then Return True

        '段落の一致を確認
        Dim workParagraph = workHeaderPart.Header.Elements(Of Paragraph).FirstOrDefault()
        Dim answerParagraph = answerHeaderPart.Header.Elements(Of Paragraph).FirstOrDefault()
        If Not IsSameParagraphProperties(workParagraph.ParagraphProperties, answerParagraph.ParagraphProperties) Then Return False

        'SDTの一致を確認
        Dim workSdt = workParagraph.Elements(Of SdtRun)
        Dim answerSdt = answerParagraph.Elements(Of SdtRun)
        If workSdt.Count <> answerSdt.Count Then Return False

        '同じRunが指定されているか
        Dim workRun = workParagraph.Elements(Of Run).FirstOrDefault()
        ' Elements returns direct children only, so this takes the first plain Run; runs nested
        ' inside SdtRun elements are left to IsSameSdtRun.
        Dim answerRun = answerParagraph.Elements(Of Run).FirstOrDefault()
        If Not IsSameParagraphRun(workRun, answerRun) Then Return False

        'すべてのSDTが一致するか
        For idx = 0 To workSdt.Count - 1
            ' Controls are compared in document order, so the same controls in swapped positions
            ' fail.
            If Not IsSameSdtRun(workSdt(idx), answerSdt(idx)) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' When both runs carry RunProperties, their colour Val and ThemeColor must agree; properties
    ''' or colour present on one side only fails. InnerText is compared in every case with
    ''' String.Equals, which is ordinal and case-sensitive, so "Title" against "title" fails.
    ''' </summary>
    Private Function IsSameParagraphRun(ByVal workRun As Run, ByVal answerRun As Run) As Boolean

        If (workRun.RunProperties Is Nothing) Xor (answerRun.RunProperties Is Nothing) Then Return False

        If (Not workRun.RunProperties Is Nothing AndAlso Not answerRun.RunProperties Is Nothing) Then

            '文字色
            Dim workColor = workRun.RunProperties.Color
            Dim answerColor = answerRun.RunProperties.Color

            If (workColor Is Nothing) Xor (answerColor Is Nothing) Then Return False
            If (Not workColor Is Nothing AndAlso Not answerColor Is Nothing) Then

                If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor) Then Return False

            End If
        End If

        '文字列
        If Not answerRun.InnerText.Equals(workRun.InnerText) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Compares the style id, the justification and the paragraph-mark colour, in that order.
    ''' Properties missing on both sides match at once. For each optional part, presence on one side
    ''' only fails, and values are compared only when both sides have that part.
    ''' </summary>
    Private Function IsSameParagraphProperties(ByVal workParagraphProperties As ParagraphProperties, ByVal answerParagraphProperties As ParagraphProperties) As Boolean

        '段落プロパティの存在有無
        If (workParagraphProperties Is Nothing) Xor (answerParagraphProperties Is Nothing) Then Return False
        If (workParagraphProperties Is Nothing) AndAlso (answerParagraphProperties Is Nothing) Then Return True
        Dim workPhStyle = workParagraphProperties.ParagraphStyleId
        Dim answerPhStyle = answerParagraphProperties.ParagraphStyleId

        '段落スタイルの存在有無
        If (workPhStyle Is Nothing) Xor (answerPhStyle Is Nothing) Then Return False

        If (Not workPhStyle Is Nothing AndAlso Not answerPhStyle Is Nothing) Then

            '段落スタイルの内容比較
            If Not IsSameVal_OpenXmlSimpleType(workPhStyle.Val, answerPhStyle.Val) Then Return False

        End If

        '段落の配置の存在有無
        Dim workJustification = workParagraphProperties.Justification
        Dim answerJustification = answerParagraphProperties.Justification
        If (workJustification Is Nothing) Xor (answerJustification Is Nothing) Then Return False

        If (Not workJustification Is Nothing AndAlso Not answerJustification Is Nothing) Then

            '段落の配置の内容比較
            If Not IsSameVal_OpenXmlSimpleType(workJustification.Val, answerJustification.Val) Then Return False

        End If

        '書式記号の書式の存在有無
        Dim workMarkRunProperties = workParagraphProperties.ParagraphMarkRunProperties
        Dim answerMarkRunProperties = answerParagraphProperties.ParagraphMarkRunProperties
        If (workMarkRunProperties Is Nothing) Xor (answerMarkRunProperties Is Nothing) Then Return False

        If (Not workMarkRunProperties Is Nothing AndAlso Not answerMarkRunProperties Is Nothing) Then

            '書式記号の文字色
            Dim workColor = workMarkRunProperties.Elements(Of Color).FirstOrDefault
            Dim answerColor = answerMarkRunProperties.Elements(Of Color).FirstOrDefault

            If (workColor Is Nothing) Xor (answerColor Is Nothing) Then Return False

            If (Not workColor Is Nothing AndAlso Not answerColor Is Nothing) Then

                If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor) Then Return False

            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' When neither control has SdtProperties the method returns True before the content is
    ''' compared. Content missing on both sides also counts as a match.
    ''' </summary>
    Private Function IsSameSdtRun(ByVal workSdtRun As SdtRun, ByVal answerSdtRun As SdtRun) As Boolean

        'SDT書式の比較
        Dim workSdtProperties = workSdtRun.SdtProperties
        Dim answerSdtProperties = answerSdtRun.SdtProperties
        If (workSdtProperties Is Nothing) Xor (answerSdtProperties Is Nothing) Then Return False
        If (workSdtProperties Is Nothing) AndAlso (answerSdtProperties Is Nothing) Then Return True

        ' The first RunProperties under each SdtProperties supplies the colour; the theme colour
        ' is compared before the explicit value.
        Dim workRunProperties = workSdtProperties.Elements(Of RunProperties).FirstOrDefault()
        Dim answerRunProperties = answerSdtProperties.Elements(Of RunProperties).FirstOrDefault()

        'Sdt文字色の存在有無
        If Not IsSameVal_OpenXmlSimpleType(workRunProperties.Color.ThemeColor, answerRunProperties.Color.ThemeColor) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workRunProperties.Color.Val, answerRunProperties.Color.Val) Then Return False

        'Sdt別名の存在有無
        Dim workSdtAlias = workSdtProperties.Elements(Of SdtAlias).FirstOrDefault()
        Dim answerSdtAlias = answerSdtProperties.Elements(Of SdtAlias).FirstOrDefault()
        If (workSdtAlias Is Nothing) Xor (answerSdtAlias Is Nothing) Then Return False

        If (Not workSdtAlias Is Nothing AndAlso Not answerSdtAlias Is Nothing) Then

            'Sdt別名

            If Not IsSameVal_OpenXmlSimpleType(workSdtAlias.Val, answerSdtAlias.Val) Then Return False

        End If

        'Sdt内容の存在を確認

        Dim workSdtContentRun = workSdtRun.SdtContentRun
        ' InnerText joins the text of every run inside the control, so the same text split across
        ' different runs still matches.
        Dim answerSdtContentRun = answerSdtRun.SdtContentRun
        If (workSdtContentRun Is Nothing) Xor (answerSdtContentRun Is Nothing) Then Return False
        If (workSdtContentRun Is Nothing) AndAlso (answerSdtContentRun Is Nothing) Then Return True

        '内容の比較

        If Not workSdtContentRun.InnerText.Equals(answerSdtContentRun.InnerText) Then Return False

        Return True

    End Function

End Class
