Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' Writes a small .docx from WordprocessingML fragments, and runs a task as the example does.
''' </summary>
Public Module Docx

    ''' <summary>The namespaces that fragments may use, declared on each part's root.</summary>
    Public Const Ns As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" " &
        "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" " &
        "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" " &
        "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
        "xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" " &
        "xmlns:wps=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape"" " &
        "xmlns:wpg=""http://schemas.microsoft.com/office/word/2010/wordprocessingGroup"" " &
        "xmlns:wp14=""http://schemas.microsoft.com/office/word/2010/wordprocessingDrawing"" " &
        "xmlns:a14=""http://schemas.microsoft.com/office/drawing/2010/main"" " &
        "xmlns:w14=""http://schemas.microsoft.com/office/word/2010/wordml"" " &
        "xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml"" " &
        "xmlns:mc=""http://schemas.openxmlformats.org/markup-compatibility/2006"" " &
        "xmlns:v=""urn:schemas-microsoft-com:vml"" xmlns:o=""urn:schemas-microsoft-com:office:office"" " &
        "xmlns:m=""http://schemas.openxmlformats.org/officeDocument/2006/math"""

    ''' <summary>
    ''' Writes a .docx in the temp folder and gives its path. body is the inside of w:body; the
    ''' others are the inside of their part's root; hyperlinks are "id url" pairs.
    ''' </summary>
    Public Function Write(body As String, Optional styles As String = Nothing, Optional numbering As String = Nothing,
                          Optional settings As String = Nothing, Optional footnotes As String = Nothing,
                          Optional endnotes As String = Nothing, Optional header As String = Nothing,
                          Optional footer As String = Nothing, Optional title As String = Nothing,
                          Optional subject As String = Nothing, Optional description As String = Nothing,
                          Optional lastModifiedBy As String = Nothing, Optional hyperlinks As String() = Nothing,
                          Optional customXml As String = Nothing) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".docx")
        Using document = WordprocessingDocument.Create(path, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim main = document.AddMainDocumentPart()
            Save(main, "document", "<w:body>" & body & "</w:body>")
            If styles IsNot Nothing Then Save(main.AddNewPart(Of StyleDefinitionsPart)(), "styles", styles)
            If numbering IsNot Nothing Then Save(main.AddNewPart(Of NumberingDefinitionsPart)(), "numbering", numbering)
            If settings IsNot Nothing Then Save(main.AddNewPart(Of DocumentSettingsPart)(), "settings", settings)
            If footnotes IsNot Nothing Then Save(main.AddNewPart(Of FootnotesPart)(), "footnotes", footnotes)
            If endnotes IsNot Nothing Then Save(main.AddNewPart(Of EndnotesPart)(), "endnotes", endnotes)
            If header IsNot Nothing Then Save(main.AddNewPart(Of HeaderPart)("rIdHeader"), "hdr", header)
            If footer IsNot Nothing Then Save(main.AddNewPart(Of FooterPart)("rIdFooter"), "ftr", footer)
            If customXml IsNot Nothing Then
                Using stream = main.AddCustomXmlPart(CustomXmlPartType.Bibliography).GetStream()
                    Dim bytes = Text.Encoding.UTF8.GetBytes(customXml)
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            End If
            For Each link In If(hyperlinks, {})
                main.AddHyperlinkRelationship(New Uri(link.Split(" "c)(1)), True, link.Split(" "c)(0))
            Next
            document.PackageProperties.Title = title
            document.PackageProperties.Subject = subject
            document.PackageProperties.Description = description
            document.PackageProperties.LastModifiedBy = lastModifiedBy
        End Using
        Return path
    End Function

    ''' <summary>Adds a part holding the XML to the main document part (or the package), and gives the path.</summary>
    Public Function AddPart(Of T As {OpenXmlPart, IFixedContentTypePart})(path As String, xml As String, Optional toPackage As Boolean = False) As String
        Using document = WordprocessingDocument.Open(path, True)
            Dim container As OpenXmlPartContainer = If(toPackage, CType(document, OpenXmlPartContainer), document.MainDocumentPart)
            Using writer As New IO.StreamWriter(container.AddNewPart(Of T)().GetStream())
                writer.Write(xml)
            End Using
        End Using
        Return path
    End Function

    Private Sub Save(part As OpenXmlPart, root As String, inner As String)
        Using writer As New IO.StreamWriter(part.GetStream(IO.FileMode.Create))
            writer.Write("<w:" & root & " " & Ns & ">" & inner & "</w:" & root & ">")
        End Using
    End Sub

    ''' <summary>A paragraph holding one run of the text.</summary>
    Public Function P(text As String, Optional properties As String = "") As String
        Return "<w:p>" & properties & "<w:r><w:t xml:space=""preserve"">" & text & "</w:t></w:r></w:p>"
    End Function

    ''' <summary>Console.Out is shared by the test classes that xunit runs in parallel.</summary>
    Private ReadOnly ConsoleLock As New Object()

    ''' <summary>Grades the task on the two files through the example, as the exam program does.</summary>
    Public Function Grade(task As String, work As String, answer As String, Optional real As Boolean = False) As Boolean
        Return Start(If(real, {"verify", task, work, answer, "real"}, {"verify", task, work, answer})).EndsWith("passed")
    End Function

    ''' <summary>Grades as Grade does, and asserts that the grading logged no exception of the task.</summary>
    Public Function GradeUnlogged(task As String, work As String, answer As String, Optional real As Boolean = False) As Boolean
        Dim log = Zalrovan.Mos.Mos2016.Core.LogUtility.LogFile
        Dim before = If(File.Exists(log), New FileInfo(log).Length, 0)
        Dim passed = Grade(task, work, answer, real)
        Dim added = If(File.Exists(log), Text.Encoding.UTF8.GetString(File.ReadAllBytes(log).Skip(CInt(before)).ToArray()), "")
        Assert.DoesNotContain(".Verifier" & task.Replace(".", "_") & Environment.NewLine, added)
        Return passed
    End Function

    ''' <summary>Starts the example, which must succeed, and gives what it printed.</summary>
    Public Function Start(ParamArray args As String()) As String
        Dim output As New IO.StringWriter()
        SyncLock ConsoleLock
            Dim previous = Console.Out
            Console.SetOut(output)
            Try
                Assert.Equal(0, Example.Program.Main(args))
            Finally
                Console.SetOut(previous)
            End Try
        End SyncLock
        Return output.ToString().Trim()
    End Function

End Module
