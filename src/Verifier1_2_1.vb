' Checks that the learner's document has an endnote placed right after a fixed phrase and that
' endnote numbering keeps its default format. VerifyInner finds the run ending with the phrase and
' requires the next run to hold an EndnoteReference. It follows that reference's Id through
' GetEndNote to the endnote, whose style count and text are then checked.
' GetEndnoteDocumentWideProperties and GetNumFormat supply the numbering check. Only WorkDocument
' is read.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim runs = WorkDocument.Document.MainDocumentPart.RootElement.Descendants(Of Run)()

        ' Only the first Text of each run is examined, and the first matching run in document
        ' order is used.
        Dim endnoteRun = runs.Where(Function(r) Not r.Elements(Of Text)().FirstOrDefault() Is Nothing _
                        AndAlso r.Elements(Of Text)().FirstOrDefault().Text.EndsWith("混合")).FirstOrDefault()
        If endnoteRun Is Nothing Then
            Return False
        End If

        Dim idx = runs.IndexOf(endnoteRun)

        ' The matched run must not be the last run. With five runs and the phrase in run index 4,
        ' 4 < 5 holds, so the check fails here.
        If runs.Count() - 1 < idx + 1 Then
            Return False
        End If

        Dim nextRun = runs(idx + 1)
        Dim endnoteReference = nextRun.Elements(Of EndnoteReference)().FirstOrDefault()
        If endnoteReference Is Nothing Then
            Return False
        End If
        Dim id = endnoteReference.Id.Value

        Dim foundEndnote = GetEndNote(WorkDocument, CInt(id))
        If foundEndnote Is Nothing Then
            Return False
        End If

        ' The endnote must contain exactly one RunStyle anywhere inside it; having none or two
        ' fails.
        If Not (1 = foundEndnote.Descendants(Of RunStyle)().Count()) Then
            Return False
        End If


        ' InnerText joins all text in the endnote, so the whole note, including the leading space,
        ' must equal the fixed string.
        If Not (" 石灰を多めに混ぜる") = foundEndnote.InnerText Then
            Return False

        End If


        Dim properties = GetEndnoteDocumentWideProperties(WorkDocument)
        Dim format = GetNumFormat(properties)
        ' Any explicit NumberingFormat fails. A missing settings part, settings root or endnote
        ' properties element gives Nothing, and that passes.
        If format IsNot Nothing Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns Nothing when the endnotes part or its root is absent, or when no endnote has the
    ''' given Id.
    ''' </summary>
    Protected Function GetEndNote(document As Mos2016.Core.WordprocessingDocument, id As Integer) As Endnote

        Dim notesPart As EndnotesPart = document.Document.MainDocumentPart.EndnotesPart
        If notesPart Is Nothing Then
            Return Nothing
        End If

        Dim notes As Endnotes = notesPart.Endnotes
        If notes Is Nothing Then
            Return Nothing
        End If
        Return notes.Elements(Of Endnote)().Where(Function(e) e.Id.Value = id).FirstOrDefault()

    End Function

    Protected Function GetEndnoteDocumentWideProperties(document As Mos2016.Core.WordprocessingDocument) As EndnoteDocumentWideProperties

        Dim settingsPart As DocumentSettingsPart = document.Document.MainDocumentPart.DocumentSettingsPart
        If settingsPart Is Nothing Then
            Return Nothing
        End If

        Dim documentSettings As Settings = settingsPart.Settings
        If documentSettings Is Nothing Then
            Return Nothing
        End If


        ' 脚注のプロパティを取得
        Return documentSettings.Elements(Of EndnoteDocumentWideProperties)().FirstOrDefault()

    End Function

    Protected Function GetNumFormat(properties As EndnoteDocumentWideProperties) As NumberingFormat
        If properties Is Nothing Then
            Return Nothing
        End If

        Return properties.NumberingFormat
    End Function

End Class
