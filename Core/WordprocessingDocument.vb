Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Pictures = DocumentFormat.OpenXml.Drawing.Pictures
Imports GraphicData = DocumentFormat.OpenXml.Drawing.GraphicData

''' <summary>
''' A .docx opened read-only for grading, with the lookups that the verifiers share. Paragraphs
''' are those of the body at any depth (tables, text boxes, content controls), in document order.
''' </summary>
Public Class WordprocessingDocument
    Implements IDisposable

    ''' <summary>The SDK's document.</summary>
    Public ReadOnly Property Document As Packaging.WordprocessingDocument

    Public Sub New(document As Packaging.WordprocessingDocument)
        Me.Document = document
    End Sub

    ''' <summary>Opens the file read-only.</summary>
    Public Shared Function Open(path As String) As WordprocessingDocument
        Return New WordprocessingDocument(Packaging.WordprocessingDocument.Open(path, False))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Document.Dispose()
    End Sub

    Public ReadOnly Property Body As Body
        Get
            Return Document.MainDocumentPart.Document.Body
        End Get
    End Property

    Public ReadOnly Property StyleDefinitionsPart As StyleDefinitionsPart
        Get
            Return Document.MainDocumentPart.StyleDefinitionsPart
        End Get
    End Property

    Public ReadOnly Property NumberingDefinitionsPart As NumberingDefinitionsPart
        Get
            Return Document.MainDocumentPart.NumberingDefinitionsPart
        End Get
    End Property

    ''' <summary>The margins of the last section (the body's own section properties).</summary>
    Public ReadOnly Property PageMargin As PageMargin
        Get
            Return GetSectionProperties()?.GetFirstChild(Of PageMargin)()
        End Get
    End Property

    Public ReadOnly Property Settings As SettingsWrapper
        Get
            Return New SettingsWrapper(Document.MainDocumentPart.DocumentSettingsPart?.Settings)
        End Get
    End Property

    ''' <summary>The document's settings part.</summary>
    Public Class SettingsWrapper
        Public ReadOnly Property Base As Settings

        Public Sub New(base As Settings)
            Me.Base = base
        End Sub
    End Class

    ''' <summary>The document properties: title, subtitle (subject), comment and last editor.</summary>
    Public ReadOnly Property Title As String
        Get
            Return Document.PackageProperties.Title
        End Get
    End Property

    Public ReadOnly Property SubTitle As String
        Get
            Return Document.PackageProperties.Subject
        End Get
    End Property

    Public ReadOnly Property Comment As String
        Get
            Return Document.PackageProperties.Description
        End Get
    End Property

    Public ReadOnly Property LastModifiedBy As String
        Get
            Return Document.PackageProperties.LastModifiedBy
        End Get
    End Property

    ''' <summary>Every paragraph of the body in document order.</summary>
    Public Function GetParagraphs() As IEnumerable(Of Paragraph)
        Return Body.Descendants(Of Paragraph)().ToList()
    End Function

    ''' <summary>
    ''' The paragraphs whose text is the given text (isLike: holds it). ignoreSpace compares
    ''' without spaces; ignoreCase compares without letter case.
    ''' </summary>
    Public Function GetParagraphs(text As String, isLike As Boolean, ignoreSpace As Boolean, ignoreCase As Boolean) As List(Of Paragraph)
        Return Paragraphs.Where(Function(p) IsMatch(p.Text, text, isLike, ignoreSpace, ignoreCase)).Select(Function(p) p.Source).ToList()
    End Function

    ''' <summary>The first paragraph that GetParagraphs finds, or Nothing.</summary>
    Public Function GetParagraph(text As String, isLike As Boolean, ignoreSpace As Boolean, ignoreCase As Boolean) As Paragraph
        Return GetParagraphs(text, isLike, ignoreSpace, ignoreCase).FirstOrDefault()
    End Function

    Private Shared Function IsMatch(value As String, text As String, isLike As Boolean, ignoreSpace As Boolean, ignoreCase As Boolean) As Boolean
        If ignoreSpace Then
            value = New String(value.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
            text = New String(text.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
        End If
        Dim comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Return If(isLike, value.IndexOf(text, comparison) >= 0, String.Equals(value, text, comparison))
    End Function

    Public ReadOnly Property Paragraphs As List(Of ParagraphWrapper)
        Get
            Return GetParagraphs().Select(Function(p) New ParagraphWrapper(Me, p)).ToList()
        End Get
    End Property

    ''' <summary>A paragraph with its text: that of its runs, text boxes included; a tab gives vbTab.</summary>
    Public Class ParagraphWrapper
        Public ReadOnly Property Document As WordprocessingDocument
        Public ReadOnly Property Source As Paragraph

        Public Sub New(document As WordprocessingDocument, paragraph As Paragraph)
            Me.Document = document
            Source = paragraph
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return String.Concat(Source.Descendants().Where(Function(e) TypeOf e Is Text OrElse TypeOf e Is TabChar).Select(Function(e) If(TypeOf e Is TabChar, vbTab, e.InnerText)))
            End Get
        End Property

        Public ReadOnly Property ParagraphProperties As ParagraphProperties
            Get
                Return Source.ParagraphProperties
            End Get
        End Property
    End Class

    Public Function GetTables() As List(Of Table)
        Return Body.Descendants(Of Table)().ToList()
    End Function

    ''' <summary>
    ''' The drawing whose name, or the name of its picture (the file name of an inserted picture),
    ''' is the given one, or Nothing.
    ''' </summary>
    Public Function GetDrawing(name As String) As Drawing
        Return Body.Descendants(Of Drawing)().FirstOrDefault(Function(d) d.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties)().Any(Function(p) p.Name IsNot Nothing AndAlso p.Name.Value = name) OrElse
                                                                 d.Descendants(Of Pictures.NonVisualDrawingProperties)().Any(Function(n) n.Name IsNot Nothing AndAlso n.Name.Value = name))
    End Function

    ''' <summary>The drawing whose text holds the given text, or Nothing.</summary>
    Public Function GetDrawingByText(text As String) As Drawing
        Return Body.Descendants(Of Drawing)().FirstOrDefault(Function(d) String.Concat(d.Descendants(Of Text)().Select(Function(t) t.Text)).Contains(text))
    End Function

    ''' <summary>The picture whose name is the given one, or Nothing.</summary>
    Public Function GetPicture(name As String) As Pictures.Picture
        Return Body.Descendants(Of Pictures.Picture)().FirstOrDefault(Function(p) p.Descendants(Of Pictures.NonVisualDrawingProperties)().Any(Function(n) n.Name IsNot Nothing AndAlso n.Name.Value = name))
    End Function

    Public Function GetGraphicDatas() As List(Of GraphicData)
        Return Body.Descendants(Of GraphicData)().ToList()
    End Function

    ''' <summary>The hyperlink whose text is the given text (isLike: holds it), or Nothing.</summary>
    Public Function getHyperLink(text As String, isLike As Boolean) As Hyperlink
        Return Body.Descendants(Of Hyperlink)().FirstOrDefault(Function(h) IsMatch(String.Concat(h.Descendants(Of Text)().Select(Function(t) t.Text)), text, isLike, False, False))
    End Function

    ''' <summary>The section properties of the body, those of its last section.</summary>
    Public Function GetSectionProperties() As SectionProperties
        Return Body.Elements(Of SectionProperties)().LastOrDefault()
    End Function

    ''' <summary>The document's default paragraph spacing.</summary>
    Public Function GetSpacingBetweenLines() As SpacingBetweenLines
        Return StyleDefinitionsPart?.Styles?.DocDefaults?.ParagraphPropertiesDefault?.ParagraphPropertiesBaseStyle?.SpacingBetweenLines
    End Function

    Public Function GetStyles() As IEnumerable(Of Style)
        Return StyleDefinitionsPart.Styles.Elements(Of Style)()
    End Function

    ''' <summary>The style that the reference names, of the given type where one is given.</summary>
    Public Function GetStyle(styleReference As OpenXmlElement, type As StyleValues?) As Style
        Dim id = styleReference?.GetAttributes().FirstOrDefault(Function(a) a.LocalName = "val").Value
        If id Is Nothing Then Return Nothing
        Return GetStyles().FirstOrDefault(Function(s) s.StyleId IsNot Nothing AndAlso s.StyleId.Value = id AndAlso
                                              (Not type.HasValue OrElse (s.Type IsNot Nothing AndAlso s.Type.Value = type.Value)))
    End Function

    ''' <summary>
    ''' The name of the style of a paragraph or a style reference; the default style of that kind
    ''' where none is named.
    ''' </summary>
    Public Function GetStyleName(element As OpenXmlElement) As String
        Dim reference = If(TypeOf element Is Paragraph, DirectCast(element, Paragraph).ParagraphProperties?.ParagraphStyleId, element)
        Dim style = GetStyle(reference, Nothing)
        If style Is Nothing Then
            Dim type = If(TypeOf element Is Paragraph OrElse TypeOf element Is ParagraphStyleId, StyleValues.Paragraph, StyleValues.Character)
            style = GetStyles().FirstOrDefault(Function(s) s.Type IsNot Nothing AndAlso s.Type.Value = type AndAlso s.Default IsNot Nothing AndAlso s.Default.Value)
        End If
        Return style?.StyleName?.Val?.Value
    End Function

    Public Function GetStyleByName(name As String) As Style
        Return GetStyles().FirstOrDefault(Function(s) s.StyleName IsNot Nothing AndAlso s.StyleName.Val = name)
    End Function

    ''' <summary>The character style of the run, or Nothing where it has none.</summary>
    Public Function GetStyleByRun(run As Run) As Style
        Return GetStyle(run?.RunProperties?.RunStyle, Nothing)
    End Function

    ''' <summary>The character style of the first run whose text is the given text (isLike: holds it).</summary>
    Public Function GetStyleByText(text As String, isLike As Boolean) As Style
        Return GetStyleByRun(Body.Descendants(Of Run)().FirstOrDefault(Function(r) IsMatch(r.InnerText, text, isLike, False, False)))
    End Function

    Private ReadOnly Property Numbering As Numbering
        Get
            Return NumberingDefinitionsPart?.Numbering
        End Get
    End Property

    Public Function GetNumberingInstance(id As NumberingId) As NumberingInstance
        Return Numbering?.Elements(Of NumberingInstance)().FirstOrDefault(Function(n) n.NumberID.Value = id.Val.Value)
    End Function

    Public Function GetAbstractNum(id As AbstractNumId) As AbstractNum
        Return Numbering?.Elements(Of AbstractNum)().FirstOrDefault(Function(a) a.AbstractNumberId.Value = id.Val.Value)
    End Function

    Public Function GetNumberingPictureBullet(id As Int32Value) As NumberingPictureBullet
        Return Numbering?.Elements(Of NumberingPictureBullet)().FirstOrDefault(Function(b) b.NumberingPictureBulletId.Value = id.Value)
    End Function

End Class
