' Checks the Print Preview and Print button on the quick access toolbar. VerifyInner compares, for
' the work and answer documents, whether the document-specific toolbar customization holds that
' control marked visible. HasVisiblePrintPreviewAndPrint walks part, CustomUI, Ribbon,
' QuickAccessToolbar and document controls, returning False at the first missing level.
' VerifyInnerMistake reads the user's Word.officeUI settings file rather than either document.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core

Imports System.IO
Imports System.Xml

Public Class Verifier3_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        ' Only equality matters: if neither document has the visible control both are False and
        ' the check passes, while work False with answer True fails.
        Dim customizeWorkDocument As Boolean = HasVisiblePrintPreviewAndPrint(WorkDocument)
        Dim customizeAnswerDocument As Boolean = HasVisiblePrintPreviewAndPrint(AnswerDocument)
        If Not customizeWorkDocument = customizeAnswerDocument Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean
        'スペルチェックを無効にしている場合、
        '「Word.officeUI」にはスペルチェック文字列は出力されない。
        'この場合、真の時にも誤りの場合にも「スペルチェックを無効にしている」が成立する
        Const fileName As String = "Word.officeUI"
        Dim filePath As String = Path.Combine(FileUtility.GetOfficeUiSettingsDirectory.FullName, fileName)
        Dim officeUiFileInfo As New FileInfo(filePath)
        'ファイルが存在しない = スペルチェックを無効にしている
        If Not officeUiFileInfo.Exists Then
            Return True
        End If

        ' XMLファイルをオブジェクト化
        Dim officeUiXmlDocument = New XmlDocument()
        ' With no resolver, external DTDs or entities referenced by the file are not fetched while
        ' loading.
        officeUiXmlDocument.XmlResolver = Nothing
        officeUiXmlDocument.Load(officeUiFileInfo.FullName)
        ' ルートエレメントを取得
        Dim xmlRoot = officeUiXmlDocument.DocumentElement
        If xmlRoot Is Nothing Then
            Return False
        End If

        ' GetElementsByTagName matches the qualified name, so controls are found only under the
        ' mso prefix. The first control whose idQ matches decides: True only when visible is
        ' exactly false, and a missing attribute gives False. With no matching control the result
        ' is True.
        For Each item As XmlElement In xmlRoot.GetElementsByTagName("mso:control")
            If item.GetAttribute("idQ") = "mso:PrintPreviewAndPrint" Then
                Return ("false").Equals(item.GetAttribute("visible"))
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' クイックアクセスツールバーにスペルチェック、文章校正の有無を参照する
    ''' </summary>
    ''' <param name="document"></param>
    ''' <returns></returns>
    Private Function HasVisiblePrintPreviewAndPrint(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument) As Boolean
        'WordprocessingDocument.QuickAccessToolbarCustomizationsPartを利用する
        Dim part As QuickAccessToolbarCustomizationsPart = document.Document.QuickAccessToolbarCustomizationsPart
        If part Is Nothing Then
            Return False
        End If

        Dim cui As DocumentFormat.OpenXml.Office.CustomUI.CustomUI = part.CustomUI
        If cui Is Nothing Then
            Return False
        End If
        Dim r As Ribbon = cui.Ribbon
        If r Is Nothing Then
            Return False
        End If
        Dim qat As QuickAccessToolbar = r.QuickAccessToolbar
        If qat Is Nothing Then
            Return False
        End If
        Dim documentControls As DocumentSpecificQuickAccessToolbarControls = qat.DocumentSpecificQuickAccessToolbarControls
        If documentControls Is Nothing Then
            Return False
        End If
        'スペルチェックと文章校正の要素は ""mso:PrintPreviewAndPrint""であることで検索する
        'スペルチェックと文章校正の要素(QuickAccessToolbarControlClone)が存在するか
        Dim printPreviewControl As QuickAccessToolbarControlClone = documentControls.Descendants(Of QuickAccessToolbarControlClone)().Where(Function(c As QuickAccessToolbarControlClone) CStr(c.IdQ) = "mso:PrintPreviewAndPrint").FirstOrDefault
        If printPreviewControl Is Nothing Then
            Return False
        End If
        '表示が可能か
        Return printPreviewControl.Visible.Value
    End Function
End Class
