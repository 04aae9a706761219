' Checks that the document-specific Quick Access Toolbar holds the ZoomTwoPages control with the
' same visibility as in the answer document. GetZoomTwoPages walks down the customization part and
' returns False at any missing level, so an absent control and a hidden one count the same.
' VerifyInnerMistake instead reads Word's saved UI settings file and passes when that file has no
' visible ZoomTwoPages entry.
Imports System.IO
Imports System.Xml
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.5.6]クイックアクセスツールバーに"表示倍率:" (拡大率 : 二段)を追加する
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_5_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Overridden to True; the base class reads this flag.
    ''' </summary>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        ' Example: the working document has no toolbar part (False) and the answer's control has
        ' Visible false (False), so the values match and the check passes.
        If GetZoomTwoPages(workDocument) <> GetZoomTwoPages(answerDocument) Then
            Return False
        End If

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        ' ミスがないことを検証する(レイアウトを元に戻す前提)

        Dim settingFile = New FileInfo(Path.Combine(FileUtility.GetOfficeUiSettingsDirectory.FullName, "Word.officeUI"))
        ' No saved settings file means no change to the application toolbar, so this counts as no
        ' mistake.
        If Not settingFile.Exists Then
            Return True
        End If

        Dim xmlDoc = New XmlDocument()
        ' External resources referenced by the file are not resolved while loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(settingFile.FullName)

        Dim rootElement = xmlDoc.DocumentElement
        If rootElement Is Nothing Then
            Return False
        End If

        ' The first control whose idQ is ZoomTwoPages decides the result; it passes only if its
        ' visible attribute is exactly "false".
        For Each control As XmlElement In rootElement.GetElementsByTagName("mso:control")

            If control.GetAttribute("idQ") = "mso:ZoomTwoPages" Then
                Return "false".Equals(control.GetAttribute("visible"))
            End If

        Next

        ' With no such control listed, the application toolbar was not changed.
        Return True

    End Function

    Private Function GetZoomTwoPages(document As WordprocessingDocument) As Boolean

        Dim customUIPart = document.Document.QuickAccessToolbarCustomizationsPart
        If customUIPart Is Nothing Then
            Return False
        End If

        Dim customUI = customUIPart.CustomUI
        If customUI Is Nothing Then
            Return False
        End If

        Dim ribbon = customUI.Ribbon
        If ribbon Is Nothing Then
            Return False
        End If

        Dim toolBar = ribbon.QuickAccessToolbar
        If toolBar Is Nothing Then
            Return False
        End If

        Dim documentSpecific = toolBar.DocumentSpecificQuickAccessToolbarControls
        If documentSpecific Is Nothing Then
            Return False
        End If

        Dim control = documentSpecific.Descendants(Of QuickAccessToolbarControlClone)().Where(Function(c) c.IdQ = "mso:ZoomTwoPages").FirstOrDefault()
        If control Is Nothing Then
            Return False
        End If

        ' The result is the control's own Visible attribute value.
        Return control.Visible.Value

    End Function
End Class
