Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports Zalrovan.Mos.Word2016

''' <summary>
''' The Core library: the verifier base (modes, mistake check, helpers) through the tasks that rest
''' on it, and the document wrapper and extensions directly.
''' </summary>
Public Class CoreTests

    ''' <summary>
    ''' The first paragraph of the rounded box that RoundBox builds; the test for Real mode also
    ''' places a plain paragraph with this text outside the box.
    ''' </summary>
    Private Const School As String = "和阿土ビジネススクール"
    ''' <summary>
    ''' The text of the paragraph that Mended builds for task 1.6.3.
    ''' </summary>
    Private Const Mend As String = "欠損を埋める"

    ''' <summary>
    ''' False maps to Practice and True to Real. The exception test below expects a failing verifier
    ''' to come back as False here rather than throw.
    ''' </summary>
    Private Function Passes(verifier As AbstractWordprocessingDocumentVerifier, work As String, answer As String, Optional real As Boolean = False) As Boolean
        Return verifier.Verify(work, answer, If(real, VerifyMode.Real, VerifyMode.Practice))
    End Function

    ''' <summary>
    ''' The anchor children are written before a:graphic inside wp:anchor. Position, extent, wrap
    ''' and docPr markup passed in therefore become siblings of the graphic, in one run of one
    ''' paragraph.
    ''' </summary>
    Private Function Anchored(anchor As String, graphic As String) As String
        Return "<w:p><w:r><w:drawing><wp:anchor>" & anchor & "<a:graphic><a:graphicData>" & graphic &
            "</a:graphicData></a:graphic></wp:anchor></w:drawing></w:r></w:p>"
    End Function

    ''' <summary>
    ''' The geometry goes into prst and the paragraphs into the text box content. Tests below find
    ''' such a shape by its text or rely on its geometry.
    ''' </summary>
    Private Function Shape(geometry As String, paragraphs As String) As String
        Return "<wps:wsp><wps:spPr><a:prstGeom prst=""" & geometry & """/></wps:spPr><wps:txbx><w:txbxContent>" &
            paragraphs & "</w:txbxContent></wps:txbx></wps:wsp>"
    End Function

    ''' <summary>The paragraph of task 1.6.3 with its style and, where given, its numbering.</summary>
    Private Function Mended(style As String, Optional numbering As String = "") As String
        ' The numbering markup sits in the same pPr after the style. The empty default leaves only
        ' the pStyle.
        Return Write(P(Mend, "<w:pPr><w:pStyle w:val=""" & style & """/>" & numbering & "</w:pPr>"))
    End Function

    ''' <summary>The rounded rectangle of task 1.7.3, its paragraph marks carrying italic.</summary>
    Private Function RoundBox(italic As String, Optional outside As String = "") As String
        ' Both paragraph marks get the same italic markup, so the answer and work boxes differ
        ' only where a test passes a different element. Outside is appended at body level after
        ' the drawing's paragraph.
        Dim mark = "<w:pPr><w:rPr>" & italic & "</w:rPr></w:pPr>"
        Return Write(Anchored("", Shape("roundRect", P(School, mark) & P("電話番号0120-00-xxxx", mark))) & outside)
    End Function

    <Fact>
    Public Sub PracticeRunsTheMistakeCheckAndRealDoesNotWhereTheTaskDoesNotAskIt()
        ' Against style "a": style "b" fails in Practice but passes in Real, so only the
        ' practice-time mistake check sees the style. Added numbering fails even in Real, so the
        ' main check covers numbering.
        Dim answer = Mended("a")
        Assert.True(Passes(New Verifier1_6_3(), Mended("a"), answer))
        Assert.False(Passes(New Verifier1_6_3(), Mended("b"), answer))
        Assert.True(Passes(New Verifier1_6_3(), Mended("b"), answer, real:=True))
        Assert.False(Passes(New Verifier1_6_3(), Mended("a", "<w:numPr><w:numId w:val=""1""/></w:numPr>"), answer, real:=True))
    End Sub

    <Fact>
    Public Sub RealRunsTheMistakeCheckWhereTheTaskAsksIt()
        ' For task 1.7.3 the mistake check also runs in Real. An extra plain paragraph with the
        ' school text outside the box fails there.
        Dim answer = RoundBox("<w:i/>")
        Assert.True(Passes(New Verifier1_7_3(), RoundBox("<w:i/>"), answer, real:=True))
        Assert.False(Passes(New Verifier1_7_3(), RoundBox("<w:i/>", P(School)), answer, real:=True))
    End Sub

    <Fact>
    Public Sub RealRunsItsOwnCheckOnTheDocumentsTextOneLineAParagraph()
        ' The answer has one paragraph per phrase plus an empty one. The same lines without the
        ' empty paragraph still pass. All phrases joined in one paragraph fail in Practice but
        ' pass in Real. Dropping the first phrase fails in Real.
        Dim phrases = {"お電話でのお問い合わせ", "利用目的、利用希望日、活動内容についてご連絡ください", "利用開始", "当日、利用開始前に所定の手続きを行っていただきます。"}
        Dim lines = String.Concat(phrases.Select(Function(t) P(t)))
        Dim answer = Write(lines & P(""))
        Dim same = Write(lines)
        Dim joined = Write(P(String.Concat(phrases)))
        Assert.True(Passes(New Verifier3_6_1(), same, answer))
        Assert.False(Passes(New Verifier3_6_1(), joined, answer))
        Assert.True(Passes(New Verifier3_6_1(), joined, answer, real:=True))
        Assert.False(Passes(New Verifier3_6_1(), Write(P(String.Concat(phrases.Skip(1)))), answer, real:=True))
    End Sub

    <Fact>
    Public Sub AnExceptionFailsTheTaskAndIsLogged()
        ' The log length is read first so only bytes appended by this test are examined. It is 0
        ' when the log does not yet exist.
        Dim before = If(File.Exists(LogUtility.LogFile), New FileInfo(LogUtility.LogFile).Length, 0)
        ' The work document lacks the paragraph the verifier looks for. The test expects False
        ' plus a log entry naming the full class and NullReferenceException.
        Assert.False(Passes(New Verifier1_6_3(), Write(P("other")), Mended("a")))
        Dim added = System.Text.Encoding.UTF8.GetString(File.ReadAllBytes(LogUtility.LogFile).Skip(CInt(before)).ToArray())
        Assert.Contains("Zalrovan.Mos.Word2016.Verifier1_6_3", added)
        Assert.Contains("NullReferenceException", added)
    End Sub

    ''' <summary>A table of task 1.3.4 whose grid column has the given attributes.</summary>
    Private Function Grid(width As String) As String
        ' The attribute text is inserted as given, so an empty string yields a gridCol with no w:w
        ' at all.
        Return Write("<w:tbl><w:tblGrid><w:gridCol" & width & "/></w:tblGrid><w:tr><w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>")
    End Function

    <Fact>
    Public Sub NumbersMayDifferByTheAllowedDifference()
        ' With the answer at 1000, 950 (difference 50) passes and 1051 (difference 51) fails. So
        ' the tolerance covers 50 but not 51.
        Dim answer = Grid(" w:w=""1000""")
        Assert.True(Passes(New Verifier1_3_4(), Grid(" w:w=""950"""), answer))
        Assert.False(Passes(New Verifier1_3_4(), Grid(" w:w=""1051"""), answer))
    End Sub

    <Fact>
    Public Sub ElementsAbsentOnBothSidesAreTheSameAndOnOneSideDifferent()
        ' The three paragraphs are "a" with the first pPr, the target paragraph, and "b" with the
        ' second pPr. The answer is one unrelated paragraph, yet results change only with the two
        ' neighbours' numbering, so they are compared with each other.
        Dim list = Function(before As String, after As String) Write(
            P("a", "<w:pPr>" & before & "</w:pPr>") & P("仕上げ磨き") & P("b", "<w:pPr>" & after & "</w:pPr>"))
        Const One = "<w:numPr><w:numId w:val=""1""/></w:numPr>"
        Dim answer = Write(P("x"))
        Assert.True(Passes(New Verifier1_6_4(), list(One, One), answer))
        Assert.True(Passes(New Verifier1_6_4(), list("", ""), answer))
        Assert.False(Passes(New Verifier1_6_4(), list(One, ""), answer))
        Assert.False(Passes(New Verifier1_6_4(), list(One, "<w:numPr><w:numId w:val=""2""/></w:numPr>"), answer))
        ' A gridCol without a width on both sides passes. A width on only one side fails.
        Assert.True(Passes(New Verifier1_3_4(), Grid(""), Grid("")))
        Assert.False(Passes(New Verifier1_3_4(), Grid(""), Grid(" w:w=""1000""")))
    End Sub

    <Fact>
    Public Sub AnOnOffElementWithoutValueIsOn()
        ' w:val="true" matches a bare w:i, while w:val="0" turns italic off and fails.
        Dim answer = RoundBox("<w:i/>")
        Assert.True(Passes(New Verifier1_7_3(), RoundBox("<w:i w:val=""true""/>"), answer))
        Assert.False(Passes(New Verifier1_7_3(), RoundBox("<w:i w:val=""0""/>"), answer))
    End Sub

    <Fact>
    Public Sub LeafTextElementsAreTheSameOnlyWithTheSameText()
        ' Only the text of wp:align varies. "right" against "center" fails, so the value is
        ' compared as text.
        Dim box = Function(align As String) Write(Anchored(
            "<wp:positionH relativeFrom=""margin""><wp:align>" & align & "</wp:align></wp:positionH><wp:positionV relativeFrom=""paragraph""><wp:posOffset>105000</wp:posOffset></wp:positionV><wp:wrapTopAndBottom/>",
            Shape("rect", P("編み始める前に自分のゲージを編んでみて、作品のゲージと照らし合わせましょう。"))))
        Assert.True(Passes(New Verifier4_2_4(), box("center"), box("center")))
        Assert.False(Passes(New Verifier4_2_4(), box("right"), box("center")))
    End Sub

    <Fact>
    Public Sub StylesAndSpacingAreComparedAttributeByAttributeAndOneByOne()
        ' Each build has docDefaults spacing with the given after value, a Normal style, and any
        ' extra styles. An after of 0 against 160 fails. An extra style "Mine" also fails even
        ' with equal defaults.
        Dim styles = Function(after As String, extra As String) Write(P("a"), styles:=
            "<w:docDefaults><w:pPrDefault><w:pPr><w:spacing w:after=""" & after & """ w:line=""259"" w:lineRule=""auto""/></w:pPr></w:pPrDefault></w:docDefaults>" &
            "<w:style w:type=""paragraph"" w:styleId=""a""><w:name w:val=""Normal""/></w:style>" & extra)
        Dim answer = styles("160", "")
        Assert.True(Passes(New Verifier2_6_5(), styles("160", ""), answer))
        Assert.False(Passes(New Verifier2_6_5(), styles("0", ""), answer))
        Assert.False(Passes(New Verifier2_6_5(), styles("160", "<w:style w:type=""paragraph"" w:styleId=""b""><w:name w:val=""Mine""/></w:style>"), answer))
    End Sub

    <Fact>
    Public Sub PageMarginsAndBordersMatchSideBySide()
        ' The sectPr is the body's last element, after one paragraph. A right margin of 1700
        ' against 1701 fails, so a difference of 1 is not tolerated. An empty sectPr on both sides
        ' passes.
        Dim margins = Function(inner As String) Write(P("a") & "<w:sectPr>" & inner & "</w:sectPr>")
        Const Margin = "<w:pgMar w:top=""1985"" w:right=""1701"" w:bottom=""1701"" w:left=""1701""/>"
        Assert.True(Passes(New Verifier4_5_2(), margins(Margin), margins(Margin)))
        Assert.False(Passes(New Verifier4_5_2(), margins(Margin.Replace("w:right=""1701""", "w:right=""1700""")), margins(Margin)))
        Assert.True(Passes(New Verifier4_5_2(), margins(""), margins("")))
        ' For Verifier5_6_4, a top border colour of FF0000 against auto fails. A pgBorders with no
        ' edges fails against one with a top edge, even though both have pgBorders.
        Dim borders = Function(edge As String) margins("<w:pgBorders w:offsetFrom=""page"">" & edge & "</w:pgBorders>")
        Const Top = "<w:top w:val=""single"" w:sz=""4"" w:space=""24"" w:color=""auto""/>"
        Assert.True(Passes(New Verifier5_6_4(), borders(Top), borders(Top)))
        Assert.False(Passes(New Verifier5_6_4(), borders(Top.Replace("auto", "FF0000")), borders(Top)))
        Assert.False(Passes(New Verifier5_6_4(), borders(""), borders(Top)))
    End Sub

    <Fact>
    Public Sub APointPassesInsideTheGeometryOnly()
        ' Only the horizontal offset varies, with a 9 by 9 extent and a vertical offset of
        ' 1000000. Equal offsets of -500000 pass; a work offset of 0 fails.
        Dim ellipse = Function(x As String) Write(Anchored(
            "<wp:positionH relativeFrom=""column""><wp:posOffset>" & x & "</wp:posOffset></wp:positionH>" &
            "<wp:positionV relativeFrom=""paragraph""><wp:posOffset>1000000</wp:posOffset></wp:positionV><wp:extent cx=""9"" cy=""9""/><wp:wrapNone/>",
            Shape("ellipse", P("100人に聞いた"))))
        Assert.True(Passes(New Verifier3_5_7(), ellipse("-500000"), ellipse("-500000")))
        Assert.False(Passes(New Verifier3_5_7(), ellipse("0"), ellipse("-500000")))
    End Sub

    <Fact>
    Public Sub BothEndsOfAMarkMustLieInsideTheGeometry()
        ' The mark runs from (50000, 50000) to (x2, 60000) inside a removal box with l=20000 and
        ' r=200000. An x2 of 40000 lies between them and passes. 10000 lies left of l and fails.
        Dim marked = Function(x2 As String) Write("<w:p><w:r><w:drawing><wp:inline><a:graphic><a:graphicData><pic:pic><pic:nvPicPr><pic:cNvPr id=""0"" name=""Picture 2""/></pic:nvPicPr>" &
            "<pic:blipFill><a:blip><a:extLst><a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect>" &
            "<a14:backgroundRemoval t=""0"" b=""0"" l=""20000"" r=""200000""><a14:foregroundMark x1=""50000"" y1=""50000"" x2=""" & x2 & """ y2=""60000""/></a14:backgroundRemoval>" &
            "</a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst></a:blip></pic:blipFill></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p>")
        Assert.True(Passes(New Verifier3_2_1(), marked("40000"), marked("40000")))
        Assert.False(Passes(New Verifier3_2_1(), marked("10000"), marked("40000")))
    End Sub

    <Fact>
    Public Sub GetParagraphFindsTheFirstWholeOrPartialMatchInDocumentOrder()
        ' Paragraphs are "Alpha beta", a table cell "beta", and "boxed" in a shape. A whole match
        ' skips index 0 and finds the cell. A partial match finds index 0 first. Paragraphs yields
        ' "boxed" twice, while GetParagraphs puts it at index 2.
        Using document = WordprocessingDocument.Open(Write(P("Alpha beta") & "<w:tbl><w:tr><w:tc>" & P("beta") & "</w:tc></w:tr></w:tbl>" &
                                                          Anchored("", Shape("rect", P("boxed")))))
            Dim all = document.GetParagraphs()
            Assert.Same(all(1), document.GetParagraph("beta", False, False, False))
            Assert.Same(all(0), document.GetParagraph("beta", True, False, False))
            Assert.Equal({all(0), all(1)}, document.GetParagraphs("beta", True, False, False))
            Assert.Same(all(2), document.GetParagraph("boxed", False, False, False))
            Assert.Equal({"Alpha beta", "beta", "boxed", "boxed"}, document.Paragraphs.Select(Function(p) p.Text))
            Assert.Null(document.GetParagraph("gamma", True, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub GetParagraphIgnoresSpacesAndCaseOnlyWhenAsked()
        Using document = WordprocessingDocument.Open(Write(P("©2016 野菜研究所") & P("Hello World")))
            Assert.Null(document.GetParagraph("©2016野菜研究所", False, False, True))
            Assert.NotNull(document.GetParagraph("©2016　野菜研究所 ", False, True, True))
            Assert.Null(document.GetParagraph("hello world", False, False, False))
            Assert.NotNull(document.GetParagraph("hello world", False, False, True))
            Assert.NotNull(document.GetParagraph("LOWOR", True, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub DrawingsAreFoundByTheirNameThePicturesFileNameOrTheirText()
        ' A drawing is found by its docPr name or by the picture's cNvPr name. GetPicture matches
        ' only the picture name, so the docPr name gives Nothing.
        Const Neko = "<pic:pic><pic:nvPicPr><pic:cNvPr id=""0"" name=""neko.jpg""/></pic:nvPicPr></pic:pic>"
        Using document = WordprocessingDocument.Open(Write(Anchored("<wp:docPr id=""1"" name=""図 1""/>", Neko) &
                                                          Anchored("<wp:docPr id=""2"" name=""箱""/>", Shape("rect", P("バザーのお知らせ")))))
            Dim drawings = document.Body.Descendants(Of Drawing)().ToList()
            Assert.Same(drawings(0), document.GetDrawing("図 1"))
            Assert.Same(drawings(0), document.GetDrawing("neko.jpg"))
            Assert.Same(drawings(1), document.GetDrawingByText("のお知らせ"))
            Assert.Same(drawings(0).Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.Picture)().Single(), document.GetPicture("neko.jpg"))
            Assert.Null(document.GetDrawing("inu.jpg"))
            Assert.Null(document.GetPicture("図 1"))
            Assert.Null(document.GetDrawingByText("募集"))
        End Using
    End Sub

    <Fact>
    Public Sub StylesLinksAndSectionsFollowTheirReferences()
        ' The first paragraph has no pStyle and falls back to Normal. A missing second RunStyle
        ' passed as Nothing gives Default Paragraph Font. A partial text without the comma finds
        ' no style with whole matching. The run without rStyle has no style. A character style ID
        ' looked up as a paragraph style gives Nothing.
        Const StyleList = "<w:style w:type=""paragraph"" w:default=""1"" w:styleId=""a""><w:name w:val=""Normal""/></w:style>" &
            "<w:style w:type=""character"" w:default=""1"" w:styleId=""a0""><w:name w:val=""Default Paragraph Font""/></w:style>" &
            "<w:style w:type=""character"" w:styleId=""E""><w:name w:val=""Emphasis""/></w:style>"
        Using document = WordprocessingDocument.Open(Write(
            "<w:p><w:pPr><w:sectPr/></w:pPr><w:r><w:rPr><w:rStyle w:val=""E""/></w:rPr><w:t>たとえば、</w:t></w:r><w:r><w:t>ある日</w:t></w:r></w:p>" &
            "<w:p><w:hyperlink r:id=""rId9""><w:r><w:t>Link text</w:t></w:r></w:hyperlink></w:p><w:sectPr><w:pgMar w:top=""1""/></w:sectPr>",
            styles:=StyleList, hyperlinks:={"rId9 http://example.com/"}))
            Dim first = document.GetParagraphs()(0)
            Assert.Equal("Normal", document.GetStyleName(first))
            Assert.Equal("Default Paragraph Font", document.GetStyleName(first.Descendants(Of RunStyle)().ElementAtOrDefault(1)))
            Assert.Equal("Emphasis", document.GetStyleName(first.Descendants(Of RunStyle)().First()))
            Assert.Same(document.GetStyleByName("Emphasis"), document.GetStyleByText("たとえば、", False))
            Assert.Null(document.GetStyleByText("たとえば", False))
            Assert.Null(document.GetStyleByRun(first.Elements(Of Run)().Last()))
            Assert.Null(document.GetStyle(first.Descendants(Of RunStyle)().First(), StyleValues.Paragraph))
            ' The hyperlink text "Link text" matches "Link" only as a partial match.
            Assert.NotNull(document.getHyperLink("Link", True))
            Assert.Null(document.getHyperLink("Link", False))
            ' The margin and section come from the body's final sectPr, not the one inside the
            ' first paragraph's pPr.
            Assert.Equal(1, document.PageMargin.Top.Value)
            Assert.Same(document.Body.LastChild, document.GetSectionProperties())
        End Using
    End Sub

    <Fact>
    Public Sub IndexOfGivesThePositionInEveryFormOrMinusOne()
        ' Body order is "a", table, "c", with "b" inside the cell. "c" is index 1 among body
        ' paragraphs, and "b" index 1 among descendants. Body.IndexOf gives -1 for "b" because it
        ' is not a direct child, and -1 for Nothing.
        Using document = WordprocessingDocument.Open(Write(P("a") & "<w:tbl><w:tr><w:tc>" & P("b") & "</w:tc></w:tr></w:tbl>" & P("c")))
            Dim table = document.GetTables().Single()
            Dim paragraphs = document.GetParagraphs()
            Assert.Equal(1, document.Body.IndexOf(table))
            Assert.Equal(1, document.Body.IndexOf(Of OpenXmlElement)(table))
            Assert.Equal(1, document.Body.ChildElements.IndexOf(table))
            Assert.Equal(1, document.Body.Elements(Of Paragraph)().IndexOf(paragraphs(2)))
            Assert.Equal(1, document.Body.Descendants(Of Paragraph)().IndexOf(paragraphs(1)))
            Assert.Equal(0, table.Descendants(Of TableRow)().IndexOf(table.GetFirstChild(Of TableRow)()))
            Assert.Equal(-1, document.Body.IndexOf(paragraphs(1)))
            Assert.Equal(-1, document.Body.Elements().IndexOf(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub BytesContainAPatternOnlyWhereItOccursWhole()
        ' A pattern matches only as a contiguous run. {0, &H70, 1} fails because 0, &H70 is
        ' followed by 0. A pattern longer than the source is never found.
        Dim bytes As Byte() = {0, 0, 2, 0, &H70, 0}
        Assert.True(bytes.Contains(New Byte() {2, 0, &H70}))
        Assert.True(bytes.Contains(New Byte() {&H70, 0}))
        Assert.False(bytes.Contains(New Byte() {0, &H70, 1}))
        Assert.False(New Byte() {2}.Contains(New Byte() {2, 0}))
    End Sub

End Class
