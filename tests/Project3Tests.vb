Imports DocumentFormat.OpenXml.Packaging

''' <summary>The tasks of project 3: each class passes on work where the task is done and fails where it is not.</summary>
Public Class Project3Tests

    ''' <summary>
    ''' Graphic data URI for pictures; Drawing uses it when no uri is given, so
    ''' Drawing(Picture(...)) builds a picture drawing.
    ''' </summary>
    Private Const Pic As String = "http://schemas.openxmlformats.org/drawingml/2006/picture"
    ''' <summary>
    ''' Graphic data URI for Word shapes; tests pass it to Drawing whenever the data comes from
    ''' Shape.
    ''' </summary>
    Private Const Wps As String = "http://schemas.microsoft.com/office/word/2010/wordprocessingShape"

    ''' <summary>A paragraph of the given parts (properties, runs).</summary>
    Private Shared Function Para(ParamArray parts As String()) As String
        ' Parts are joined in the order given, so a pPr string must be the first part to act as
        ' the paragraph's properties, as in Task3_3_1.
        Return "<w:p>" & String.Concat(parts) & "</w:p>"
    End Function

    ''' <summary>A run of the text, with run properties where some are given.</summary>
    Private Shared Function R(text As String, Optional rPr As String = "") As String
        ' rPr is wrapped only when non-empty, so R("x") gives a run with no w:rPr at all.
        ' xml:space preserve keeps edge spaces, such as the trailing one in the header run of
        ' Task3_2_5.
        Return "<w:r>" & If(rPr = "", "", "<w:rPr>" & rPr & "</w:rPr>") & "<w:t xml:space=""preserve"">" & text & "</w:t></w:r>"
    End Function

    ''' <summary>A table: head is what comes before the rows (tblPr, tblGrid); each row is the inside of w:tr.</summary>
    Private Shared Function Tbl(head As String, ParamArray rows As String()) As String
        ' head goes in verbatim and may be empty. Each row string gets its own w:tr, so Tbl("", a,
        ' b) gives a two-row table, and an array passed for rows (Task3_3_3) gives one row per
        ' element.
        Return "<w:tbl>" & head & String.Concat(rows.Select(Function(row) "<w:tr>" & row & "</w:tr>")) & "</w:tbl>"
    End Function

    ''' <summary>
    ''' Builds a table cell whose only content is what P makes from text; tcPr, such as gridSpan or
    ''' tcW, is wrapped only when given.
    ''' </summary>
    Private Shared Function Cell(text As String, Optional tcPr As String = "") As String
        Return "<w:tc>" & If(tcPr = "", "", "<w:tcPr>" & tcPr & "</w:tcPr>") & P(text) & "</w:tc>"
    End Function

    ''' <summary>A run holding a drawing: anchored by pos (positionH, positionV, extent, wrap) or inline.</summary>
    Private Shared Function Drawing(data As String, Optional uri As String = Pic, Optional name As String = "図 1", Optional pos As String = Nothing) As String
        ' pos doubles as the switch: Nothing gives an inline drawing, and any string gives an
        ' anchor, even one holding only an extent, as in Task3_7_1.
        Dim kind = If(pos Is Nothing, "inline", "anchor")
        ' For an anchor, the caller's pos replaces the default extent entirely, so pos must carry
        ' its own wp:extent and wrap. Inline drawings get the fixed 9 by 9 extent.
        Return "<w:r><w:drawing><wp:" & kind & ">" & If(pos, "<wp:extent cx=""9"" cy=""9""/>") & "<wp:docPr id=""1"" name=""" & name &
            """/><a:graphic><a:graphicData uri=""" & uri & """>" & data & "</a:graphicData></a:graphic></wp:" & kind & "></w:drawing></w:r>"
    End Function

    ''' <summary>A picture with an image effect of its blip and its shape properties.</summary>
    Private Shared Function Picture(name As String, Optional effect As String = "", Optional spPr As String = "") As String
        ' effect lands inside the blip's image-properties extension and spPr inside pic:spPr. With
        ' the defaults both are empty, so a plain picture still carries the extension with an
        ' empty imgEffect.
        Return "<pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name & """/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip><a:extLst>" &
            "<a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect>" & effect &
            "</a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst></a:blip></pic:blipFill><pic:spPr>" & spPr & "</pic:spPr></pic:pic>"
    End Function

    ''' <summary>A shape with its shape properties and, where given, the paragraphs of its text box.</summary>
    Private Shared Function Shape(spPr As String, Optional text As String = Nothing) As String
        ' Nothing omits the text box altogether, while an empty string still emits an empty
        ' txbxContent; bodyPr always closes the shape.
        Return "<wps:wsp><wps:spPr>" & spPr & "</wps:spPr>" & If(text Is Nothing, "", "<wps:txbx><w:txbxContent>" & text & "</w:txbxContent></wps:txbx>") & "<wps:bodyPr/></wps:wsp>"
    End Function

    ''' <summary>A document with a SmartArt diagram whose shapes hold the texts, after the body given.</summary>
    Private Shared Function Diagram(body As String, ParamArray texts As String()) As String
        ' The body is written first and the diagram drawing part is added to that result, with one
        ' dsp:sp per text in order. Diagram(P("a"), "捕獲", "食事") therefore gives two shapes.
        Return AddPart(Of DiagramPersistLayoutPart)(Write(body), "<dsp:drawing xmlns:dsp=""http://schemas.microsoft.com/office/drawing/2008/diagram"" " & Ns & "><dsp:spTree>" &
            String.Concat(texts.Select(Function(t) "<dsp:sp><dsp:txBody><a:p><a:r><a:t>" & t & "</a:t></a:r></a:p></dsp:txBody></dsp:sp>")) & "</dsp:spTree></dsp:drawing>")
    End Function

    <Fact>
    Public Sub Task3_1_1()
        ' The answer and each submission come from separate calls, so they are distinct documents.
        ' Changing only the second shape's text is expected to fail.
        Dim answer = Diagram(P("a"), "捕獲", "食事")
        Assert.True(Grade("3.1.1", Diagram(P("a"), "捕獲", "食事"), answer))
        Assert.False(Grade("3.1.1", Diagram(P("a"), "捕獲", "テキスト"), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_2()
        ' The target runs need bold and a red double underline together.
        Dim done = "<w:b/><w:u w:val=""double"" w:color=""FF0000""/>"
        Dim answer = Write(Para(R("プライベートエリア", done)) & Para(R("ハンティングエリア", done)))
        Assert.True(Grade("3.1.2", Write(Para(R("プライベートエリア", done)) & Para(R("ハンティングエリア", done))), answer))
        ' Only the second paragraph differs here, with bold and a plain single underline, so every
        ' target run must be checked, not just the first.
        Assert.False(Grade("3.1.2", Write(Para(R("プライベートエリア", done)) & Para(R("ハンティングエリア", "<w:b/><w:u w:val=""single""/>"))), answer))
        ' A run without text, a tab, comes before the target's run.
        Assert.True(Grade("3.1.2", Write(Para("<w:r><w:tab/></w:r>", R("プライベートエリア", done)) & Para(R("ハンティングエリア", done))), answer))
    End Sub

    ''' <summary>The text between a continuous section break and a two-column one, or the body's own sectPr where toTheEnd.</summary>
    Private Shared Function Columns(cols As String, Optional toTheEnd As Boolean = False) As String
        ' The same section properties serve either placement, so the two toTheEnd cases differ
        ' only in where the columns section break sits.
        Dim columnsSection = "<w:sectPr><w:type w:val=""continuous""/>" & cols & "</w:sectPr>"
        ' The first paragraph ends a continuous section, which puts the text paragraph between two
        ' section breaks. Without toTheEnd, a paragraph carrying the columns sectPr follows the
        ' text, and then P("b").
        Return Write(P("", "<w:pPr><w:sectPr><w:type w:val=""continuous""/><w:docGrid w:type=""lines"" w:linePitch=""360""/></w:sectPr></w:pPr>") &
            P("目は暗いところで膨らみます。") & If(toTheEnd, columnsSection, P("", "<w:pPr>" & columnsSection & "</w:pPr>") & P("b")))
    End Function

    <Fact>
    Public Sub Task3_1_3()
        ' The answer has two columns, a 425 spacing and a separator line; the next case drops only
        ' w:sep and is expected to fail.
        Dim answer = Columns("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>")
        Assert.True(Grade("3.1.3", Columns("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>"), answer))
        Assert.False(Grade("3.1.3", Columns("<w:cols w:num=""2"" w:space=""425""/>"), answer))
        ' The two columns run to the end: the body's own sectPr closes them.
        Assert.True(Grade("3.1.3", Columns("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>", toTheEnd:=True), answer))
        ' One column: the columns element holds a spacing and no count.
        Assert.False(GradeUnlogged("3.1.3", Columns("<w:cols w:space=""425""/>"), answer))
        ' Both placements are checked, so a one-column section fails whether it closes mid-body or
        ' ends the body.
        Assert.False(GradeUnlogged("3.1.3", Columns("<w:cols w:space=""425""/>", toTheEnd:=True), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_4()
        Const Cat = "猫が人間に飼われるようになったのは、石器時代後期からといわれています。"
        ' The line spacing is on the Cat paragraph only; the neighbouring paragraphs carry none.
        Dim spacing = "<w:pPr><w:spacing w:line=""360"" w:lineRule=""auto""/></w:pPr>"
        Dim answer = Write(P("a") & P(Cat, spacing) & P("b"))
        Assert.True(Grade("3.1.4", Write(P("a") & P(Cat, spacing) & P("b")), answer))
        ' The same text without the spacing fails, and the next case lacks the Cat text entirely.
        Assert.False(Grade("3.1.4", Write(P("a") & P(Cat) & P("b")), answer))
        Assert.False(GradeUnlogged("3.1.4", Write(P("a") & P("b") & P("c")), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_5()
        ' Only the first grid column's width varies; the second stays 3000.
        Dim grid = Function(w As Integer) Write(Tbl("<w:tblGrid><w:gridCol w:w=""" & w & """/><w:gridCol w:w=""3000""/></w:tblGrid>", Cell("a") & Cell("b")))
        Dim answer = grid(2000)
        ' Against the answer's 2000, a width of 2020 is expected to pass and 2500 to fail, so a
        ' difference of 20 is tolerated but 500 is not.
        Assert.True(Grade("3.1.5", grid(2020), answer))
        Assert.False(Grade("3.1.5", grid(2500), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_6()
        ' The target run needs bold, a theme-shaded colour and dot emphasis together; bold alone
        ' fails in the next case.
        Dim done = "<w:b/><w:color w:val=""385623"" w:themeColor=""accent6"" w:themeShade=""80""/><w:em w:val=""dot""/>"
        Dim answer = Write(Para(R("猫は"), R("18時間くらい", done), R("眠ります。")))
        Assert.True(Grade("3.1.6", Write(Para(R("猫は"), R("18時間くらい", done), R("眠ります。"))), answer))
        Assert.False(Grade("3.1.6", Write(Para(R("猫は"), R("18時間くらい", "<w:b/>"), R("眠ります。"))), answer))
        ' A tab run starts the paragraph; the neighbours carry a font and stay plain.
        Assert.True(Grade("3.1.6", Write(Para("<w:r><w:tab/></w:r>", R("猫は"), R("18時間くらい", done), R("眠ります。"))), answer))
        Dim font = "<w:rFonts w:hint=""eastAsia""/>"
        ' A lambda, so each call builds a fresh document. Submission and answer both have the font
        ' hint on every run, and the task properties only on the middle one.
        Dim fonts = Function() Write(Para(R("猫は", font), R("18時間くらい", font & done), R("眠ります。", font)))
        Assert.True(Grade("3.1.6", fonts(), fonts()))
    End Sub

    <Fact>
    Public Sub Task3_2_1()
        ' Builds a picture whose image effect is a background removal with fixed bounds; marks
        ' goes inside it and is empty for the answer.
        Dim removal = Function(marks As String) Write(Para(Drawing(Picture("Picture 2",
            "<a14:backgroundRemoval t=""9892"" b=""89892"" l=""10000"" r=""92830"">" & marks & "</a14:backgroundRemoval>"))))
        Dim answer = removal("")
        ' Against an answer with no marks, a foreground mark from 40000,60000 to 45000,70000 is
        ' expected to pass and one ending at 5000,5000 to fail. The mark's coordinates decide the
        ' result, not merely its presence.
        Assert.True(Grade("3.2.1", removal("<a14:foregroundMark x1=""40000"" y1=""60000"" x2=""45000"" y2=""70000""/>"), answer))
        Assert.False(Grade("3.2.1", removal("<a14:foregroundMark x1=""40000"" y1=""60000"" x2=""5000"" y2=""5000""/>"), answer))
        ' A picture with no background removal at all also fails.
        Assert.False(Grade("3.2.1", Write(Para(Drawing(Picture("Picture 2")))), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_2()
        ' The artistic marker is the image effect under test; the same picture with an empty
        ' effect fails.
        Dim answer = Write(Para(Drawing(Picture("Picture 26", "<a14:artisticMarker/>"))))
        Assert.True(Grade("3.2.2", Write(Para(Drawing(Picture("Picture 26", "<a14:artisticMarker/>")))), answer))
        Assert.False(Grade("3.2.2", Write(Para(Drawing(Picture("Picture 26")))), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_3()
        ' The footnote body is a reference-mark run styled a3 followed by the note's text run. Its
        ' id matches the reference in the main text.
        Dim note = "<w:footnote w:id=""1""><w:p><w:r><w:rPr><w:rStyle w:val=""a3""/></w:rPr><w:footnoteRef/></w:r>" & R("トマトを裏ごししたもの") & "</w:p></w:footnote>"
        ' The footnote reference run directly follows the target text in the same paragraph; the
        ' note XML goes in through the footnotes argument.
        Dim done = Function() Write(Para(R("原料は瓶詰めのホールトマト"), "<w:r><w:rPr><w:rStyle w:val=""a3""/></w:rPr><w:footnoteReference w:id=""1""/></w:r>") &
            P("塩を加えて調味したものです。") & P("栄養素"), footnotes:=note)
        Dim answer = done()
        Assert.True(Grade("3.2.3", done(), answer))
        ' Typing the note as an ordinary paragraph with an asterisk is expected to fail, as is a
        ' document missing the target paragraph.
        Assert.False(Grade("3.2.3", Write(P("原料は瓶詰めのホールトマト＊") & P("塩を加えて調味したものです。") & P("栄養素") & P("＊トマトを裏ごししたもの")), answer))
        Assert.False(GradeUnlogged("3.2.3", Write(P("塩を加えて調味したものです。") & P("栄養素")), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_4()
        Dim answer = Write(P("©2016 野菜研究所"))
        Assert.True(Grade("3.2.4", Write(P("©2016 野菜研究所")), answer))
        Assert.False(Grade("3.2.4", Write(P("(c)2016 野菜研究所")), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_5()
        ' The header paragraph is right-aligned. It holds a red text run and then a content
        ' control aliased タイトル, whose content is a plain run.
        Dim header = Para("<w:pPr><w:pStyle w:val=""a4""/><w:jc w:val=""right""/></w:pPr>", R("野菜研究所 ", "<w:color w:val=""FF0000""/>"),
            "<w:sdt><w:sdtPr><w:rPr><w:color w:val=""4472C4"" w:themeColor=""accent1""/></w:rPr><w:alias w:val=""タイトル""/></w:sdtPr><w:sdtContent>" & R("トマト") & "</w:sdtContent></w:sdt>")
        Dim answer = Write(P("a"), header:=header)
        Assert.True(Grade("3.2.5", Write(P("a"), header:=header), answer))
        ' The same XML placed in the footer fails, so the header is checked specifically.
        Assert.False(Grade("3.2.5", Write(P("a"), footer:=header), answer))
        ' The content control has another alias.
        Assert.False(Grade("3.2.5", Write(P("a"), header:=header.Replace("タイトル", "作成者")), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_1()
        ' The centred table follows the date paragraph; its first row starts with an empty trPr.
        Dim table = Tbl("<w:tblPr><w:jc w:val=""center""/></w:tblPr>", "<w:trPr/>" & Cell("日本の文化遺産"))
        ' rPr goes on the date run and mark on the heading's paragraph-mark properties, so the two
        ' can be varied independently.
        Dim doc = Function(rPr As String, mark As String) Write(P("世界遺産", "<w:pPr><w:pStyle w:val=""1""/><w:rPr>" & mark & "</w:rPr></w:pPr>") &
            Para("<w:pPr><w:jc w:val=""right""/></w:pPr>", R("2016年12月現在", rPr)) & table)
        Dim answer = doc("<w:i/>", "")
        ' A font hint on the heading's paragraph mark still passes, while bold instead of italic
        ' on the date fails.
        Assert.True(Grade("3.3.1", doc("<w:i/>", "<w:rFonts w:hint=""eastAsia""/>"), answer))
        Assert.False(Grade("3.3.1", doc("<w:b/>", "<w:rFonts w:hint=""eastAsia""/>"), answer))
        ' The heading before it became italic too.
        Assert.False(Grade("3.3.1", doc("<w:i/>", "<w:i/>"), answer))
        ' A heading without paragraph properties, a first row without row properties: done; the row aligned right: not.
        Dim plain = Function(heading As String, trPr As String) Write(heading & Para("<w:pPr><w:jc w:val=""right""/></w:pPr>", R("2016年12月現在", "<w:i/>")) &
            Tbl("<w:tblPr><w:jc w:val=""center""/></w:tblPr>", trPr & Cell("日本の文化遺産")))
        Dim styled = P("世界遺産", "<w:pPr><w:pStyle w:val=""1""/></w:pPr>")
        ' Each variant changes only the heading or only the row properties, and keeps the italic
        ' date and centred table of the answer.
        Assert.True(Grade("3.3.1", plain(P("世界遺産"), "<w:trPr/>"), answer))
        Assert.True(Grade("3.3.1", plain(styled, ""), answer))
        ' Right alignment at row level fails even though the table itself is still centred.
        Assert.False(Grade("3.3.1", plain(styled, "<w:trPr><w:jc w:val=""right""/></w:trPr>"), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_2()
        ' The head cell spans both grid columns and is vertically centred; two separate cells in
        ' the first row fail.
        Dim head = Cell("世界遺産の種類", "<w:gridSpan w:val=""2""/><w:vAlign w:val=""center""/>")
        Dim answer = Write(Tbl("", head, Cell("文化遺産") & Cell("自然遺産")))
        Assert.True(Grade("3.3.2", Write(Tbl("", head, Cell("文化遺産") & Cell("自然遺産"))), answer))
        Assert.False(Grade("3.3.2", Write(Tbl("", Cell("世界遺産の種類") & Cell(""), Cell("文化遺産") & Cell("自然遺産"))), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_3()
        ' rows is passed straight through as the ParamArray of Tbl, so each array element becomes
        ' one row of the second table; the first table is fixed.
        Dim doc = Function(rows As String()) Write(Tbl("", Cell("世界遺産の種類")) & Tbl("", rows))
        Dim answer = doc({Cell("日本の自然遺産"), Cell("屋久島"), Cell("白神山地")})
        Assert.True(Grade("3.3.3", doc({Cell("日本の自然遺産"), Cell("屋久島"), Cell("白神山地")}), answer))
        ' Dropping the last row, 白神山地, is expected to fail.
        Assert.False(Grade("3.3.3", doc({Cell("日本の自然遺産"), Cell("屋久島")}), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_4()
        ' The picture sits in a centred paragraph after P("a"), and spPr carries the effects.
        Dim doc = Function(spPr As String) Write(P("a") & Para("<w:pPr><w:jc w:val=""center""/></w:pPr>", Drawing(Picture("図 2", spPr:=spPr))))
        ' Soft edges plus a 3D scene and shape, all in the picture's shape properties.
        Dim effects = "<a:effectLst><a:softEdge rad=""63500""/></a:effectLst><a:scene3d><a:camera prst=""orthographicFront""/><a:lightRig rig=""threePt"" dir=""t""/></a:scene3d><a:sp3d/>"
        Dim answer = doc(effects)
        Assert.True(Grade("3.3.4", doc(effects), answer))
        Assert.False(Grade("3.3.4", doc(""), answer))
        ' The same effects in a paragraph without centring fail, so alignment is checked too.
        Assert.False(GradeUnlogged("3.3.4", Write(P("a") & Para(Drawing(Picture("図 2", spPr:=effects)))), answer))
    End Sub

    <Fact>
    Public Sub Task3_4_1()
        ' White text with a shadow and an outline, applied to the only run of the shape's text
        ' box.
        Dim art = "<w:color w:val=""FFFFFF""/><w14:shadow w14:blurRad=""38100"" w14:dist=""19050"" w14:dir=""2700000"" w14:algn=""tl""><w14:srgbClr w14:val=""000000""/></w14:shadow>" &
            "<w14:textOutline w14:w=""9525"" w14:cap=""flat"" w14:cmpd=""sng"" w14:algn=""ctr""/>"
        ' The shape is centred across on the margin and offset 0 down from the paragraph. It
        ' carries its own extent and no wrapping, as Drawing needs for an anchor.
        Dim pos = "<wp:positionH relativeFrom=""margin""><wp:align>center</wp:align></wp:positionH><wp:positionV relativeFrom=""paragraph""><wp:posOffset>0</wp:posOffset></wp:positionV><wp:extent cx=""9"" cy=""9""/><wp:wrapNone/>"
        ' The shape has empty shape properties, its text box holds the styled run, and Wps marks
        ' the graphic as a shape.
        Dim answer = Write(Para(Drawing(Shape("", Para(R("ザックリと日本の歴史", art))), Wps, pos:=pos)))
        Assert.True(Grade("3.4.1", Write(Para(Drawing(Shape("", Para(R("ザックリと日本の歴史", art))), Wps, pos:=pos))), answer))
        Assert.False(Grade("3.4.1", Write(P("ザックリと日本の歴史")), answer))
        ' Placed by an offset across where the answer aligns; aligned down from the paragraph where the answer is placed from the margin.
        Dim wordArt = Function(position As String) Write(Para(Drawing(Shape("", Para(R("ザックリと日本の歴史", art))), Wps, pos:=position)))
        ' Replacing the horizontal alignment with an offset gives the across variant.
        Assert.False(GradeUnlogged("3.4.1", wordArt(pos.Replace("<wp:align>center</wp:align>", "<wp:posOffset>0</wp:posOffset>")), answer))
        ' Replace on "paragraph" changes only positionV's relativeFrom, because positionH already
        ' uses margin.
        Assert.False(GradeUnlogged("3.4.1", wordArt(pos.Replace("<wp:posOffset>0</wp:posOffset></wp:positionV>", "<wp:align>top</wp:align></wp:positionV>")),
            wordArt(pos.Replace("""paragraph""", """margin"""))))
    End Sub

    <Fact>
    Public Sub Task3_4_2()
        ' Only the first cell's width varies; both widths are in dxa, and the second stays 5000,
        ' with 1701 passing and 2000 failing.
        Dim doc = Function(w As Integer) Write(Tbl("", Cell("時代", "<w:tcW w:w=""" & w & """ w:type=""dxa""/>") & Cell("出来事", "<w:tcW w:w=""5000"" w:type=""dxa""/>")))
        Dim answer = doc(1701)
        Assert.True(Grade("3.4.2", doc(1701), answer))
        Assert.False(Grade("3.4.2", doc(2000), answer))
    End Sub

    <Fact>
    Public Sub Task3_4_3()
        ' A NameList person nested inside two Author levels; the Replace further down removes it
        ' whole.
        Dim author = "<b:Author><b:Author><b:NameList><b:Person><b:Last>日本</b:Last><b:First>太郎</b:First></b:Person></b:NameList></b:Author></b:Author>"
        ' Builds a bibliography holding one book source whose year is the parameter; 2016 is the
        ' answer and 2015 fails.
        Dim sources = Function(year As Integer) "<b:Sources xmlns:b=""http://schemas.openxmlformats.org/officeDocument/2006/bibliography""><b:Source><b:SourceType>Book</b:SourceType>" &
            author & "<b:Title>歴史入門</b:Title><b:Year>" & year & "</b:Year></b:Source></b:Sources>"
        Dim source = Function(year As Integer) Write(P("a"), customXml:=sources(year))
        Dim answer = source(2016)
        Assert.True(Grade("3.4.3", source(2016), answer))
        Assert.False(Grade("3.4.3", source(2015), answer))
        ' No custom XML part, or a source without an author: not done.
        Assert.False(GradeUnlogged("3.4.3", Write(P("a")), answer))
        Assert.False(GradeUnlogged("3.4.3", Write(P("a"), customXml:=sources(2016).Replace(author, "")), answer))
        ' Another custom XML part comes before the sources: done.
        Dim second = Write(P("a"), customXml:="<a/>")
        ' The document is opened for editing so that a new bibliography part can be added to the
        ' main part and the sources written into it.
        Using document = WordprocessingDocument.Open(second, True)
            ' The inner Using disposes the writer, flushing the sources into the part stream,
            ' before the outer Using closes and saves the package.
            Using writer As New StreamWriter(document.MainDocumentPart.AddCustomXmlPart(CustomXmlPartType.Bibliography).GetStream())
                writer.Write(sources(2016))
            End Using
        End Using
        ' The sources are expected to be found even though they are not in the first custom XML
        ' part.
        Assert.True(Grade("3.4.3", second, answer))
    End Sub

    <Fact>
    Public Sub Task3_4_4()
        ' The endnote body mirrors the footnote of Task3_2_3, with style a5 and an endnoteRef
        ' mark.
        Dim note = "<w:endnote w:id=""1""><w:p><w:r><w:rPr><w:rStyle w:val=""a5""/></w:rPr><w:endnoteRef/></w:r>" & R("外部からの侵入者を防ぐための堀") & "</w:p></w:endnote>"
        ' The reference run sits between the two text runs, right after 「環濠.
        Dim done = Function() Write(Para(R("集落の周りに「環濠"), "<w:r><w:rPr><w:rStyle w:val=""a5""/></w:rPr><w:endnoteReference w:id=""1""/></w:r>", R("」を巡らせた。")), endnotes:=note)
        Dim answer = done()
        Assert.True(Grade("3.4.4", done(), answer))
        ' Writing the note in brackets inline is expected to fail.
        Assert.False(Grade("3.4.4", Write(P("集落の周りに「環濠（外部からの侵入者を防ぐための堀）」を巡らせた。")), answer))
    End Sub

    <Fact>
    Public Sub Task3_5_1()
        ' These two paragraphs must come before the diagram.
        Dim anchor = P("ただし、天候によっては中止する場合があります。") & P("マウンテンバイク")
        ' An inline drawing whose graphic data URI is the diagram one, with empty data.
        Dim smartArt = Para(Drawing("", "http://schemas.openxmlformats.org/drawingml/2006/diagram"))
        Dim after = P("マウンテンバイクは、荒地や悪路を走る専門の自転車で坂を駆け下りるスポーツです。")
        Dim answer = Diagram(anchor & smartArt & after, "受付", "出発")
        Assert.True(Grade("3.5.1", Diagram(anchor & smartArt & after, "受付", "出発"), answer))
        Assert.False(Grade("3.5.1", Write(anchor & after), answer))
        ' The same diagram placed before the anchor paragraphs fails, so its position in the body
        ' matters.
        Assert.False(Grade("3.5.1", Diagram(smartArt & anchor & after, "受付", "出発"), answer))
    End Sub

    <Fact>
    Public Sub Task3_5_2()
        Const Course = "3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、"
        ' The link targets a bookmark through w:anchor and wraps the run 高山植物; the same run
        ' outside a hyperlink fails.
        Dim link = "<w:hyperlink w:anchor=""_参考：高山植物"">" & R("高山植物") & "</w:hyperlink>"
        Dim answer = Write(Para(R(Course), link, R("を楽しみましょう。")))
        Assert.True(Grade("3.5.2", Write(Para(R(Course), link, R("を楽しみましょう。"))), answer))
        Assert.False(Grade("3.5.2", Write(Para(R(Course), R("高山植物"), R("を楽しみましょう。"))), answer))
        Assert.False(GradeUnlogged("3.5.2", Write(P("a")), answer))
    End Sub

    <Fact>
    Public Sub Task3_5_3()
        ' The drawing is named スクロール: 横 22, and its shape has only the line properties given.
        Dim doc = Function(ln As String) Write(Para(Drawing(Shape(ln), Wps, "スクロール: 横 22")))
        ' A red solid line of width 28575 is the answer; a 12700 line in accent1 fails.
        Dim answer = doc("<a:ln w=""28575""><a:solidFill><a:srgbClr val=""FF0000""/></a:solidFill></a:ln>")
        Assert.True(Grade("3.5.3", doc("<a:ln w=""28575""><a:solidFill><a:srgbClr val=""FF0000""/></a:solidFill></a:ln>"), answer))
        Assert.False(Grade("3.5.3", doc("<a:ln w=""12700""><a:solidFill><a:schemeClr val=""accent1""/></a:solidFill></a:ln>"), answer))
    End Sub

    <Fact>
    Public Sub Task3_5_5()
        ' Adds a theme part to a plain document, with the same name on the theme and on its
        ' colour, font and format schemes.
        Dim theme = Function(name As String) AddPart(Of ThemePart)(Write(P("a")), "<a:theme " & Ns & " name=""" & name & """><a:themeElements><a:clrScheme name=""" & name &
            """/><a:fontScheme name=""" & name & """/><a:fmtScheme name=""" & name & """/></a:themeElements></a:theme>")
        Dim answer = theme("イオン")
        Assert.True(Grade("3.5.5", theme("イオン"), answer))
        ' In the failing case only the name differs.
        Assert.False(Grade("3.5.5", theme("Office テーマ"), answer))
    End Sub

    <Fact>
    Public Sub Task3_5_6()
        ' The answer and the passing submission are built the same way and left unchanged.
        Dim answer = Write(P("a"), customXml:="<a/>")
        Dim notDone = Write(P("a"), customXml:="<a/>")
        ' notDone is its own document, so setting its creator leaves answer untouched; the change
        ' is saved when the Using ends.
        Using document = WordprocessingDocument.Open(notDone, True)
            document.PackageProperties.Creator = "日本太郎"
        End Using
        Assert.True(Grade("3.5.6", Write(P("a"), customXml:="<a/>"), answer))
        ' A creator in the package properties is expected to fail the task.
        Assert.False(Grade("3.5.6", notDone, answer))
    End Sub

    <Fact>
    Public Sub Task3_5_7()
        ' Wraps a number as a position offset, for either axis.
        Dim offset = Function(value As Integer) "<wp:posOffset>" & value & "</wp:posOffset>"
        ' An ellipse with text, anchored relative to the column across and the paragraph down,
        ' with a fixed extent and no wrap. h and v are the inner XML of each position.
        Dim placed = Function(h As String, v As String) Write(Para(Drawing(Shape("<a:prstGeom prst=""ellipse""/>", P("100人に聞いた")), Wps, pos:="<wp:positionH relativeFrom=""column"">" & h &
            "</wp:positionH><wp:positionV relativeFrom=""paragraph"">" & v & "</wp:positionV><wp:extent cx=""1440000"" cy=""900000""/><wp:wrapNone/>")))
        ' Varies only the horizontal offset; the vertical one stays at 1200000.
        Dim doc = Function(x As Integer) placed(offset(x), offset(1200000))
        Dim answer = doc(-640000)
        ' Against the answer's -640000, -600000 is expected to pass and 0 to fail, so a gap of
        ' 40000 is accepted but 640000 is not.
        Assert.True(Grade("3.5.7", doc(-600000), answer))
        Assert.False(Grade("3.5.7", doc(0), answer))
        ' Placed by an alignment, across or down.
        Assert.False(GradeUnlogged("3.5.7", placed("<wp:align>left</wp:align>", offset(1200000)), answer))
        Assert.False(GradeUnlogged("3.5.7", placed(offset(-600000), "<wp:align>top</wp:align>"), answer))
    End Sub

    <Fact>
    Public Sub Task3_6_1()
        ' Five paragraphs; the answer is just this text.
        Dim flow = P("ご利用の流れ") & P("お電話でのお問い合わせ") & P("利用目的、利用希望日、活動内容についてご連絡ください") & P("利用開始") & P("当日、利用開始前に所定の手続きを行っていただきます。")
        Dim answer = Write(flow)
        ' Both assertions run with real False and then True, and the same outcome is expected
        ' either way.
        For Each real In {False, True}
            Assert.True(Grade("3.6.1", Write(flow), answer, real))
            Assert.False(Grade("3.6.1", Write(P("ご利用の流れ")), answer, real))
        Next
    End Sub

    <Fact>
    Public Sub Task3_6_2()
        ' open is placed after the centring pPr and before the PAGE field's begin, and close after
        ' its end, so the brackets surround the field result.
        Dim page = Function(open As String, close As String) "<w:sdt><w:sdtPr><w:docPartObj><w:docPartGallery w:val=""Page Numbers (Bottom of Page)""/><w:docPartUnique/></w:docPartObj></w:sdtPr><w:sdtContent>" &
            Para("<w:pPr><w:jc w:val=""center""/></w:pPr>" & open & "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">PAGE   \* MERGEFORMAT</w:instrText></w:r>",
                 "<w:r><w:fldChar w:fldCharType=""separate""/></w:r>", R("1"), "<w:r><w:fldChar w:fldCharType=""end""/></w:r>" & close) & "</w:sdtContent></w:sdt>"
        ' settings is an empty string in all three documents.
        Dim answer = Write(P("a"), settings:="", footer:=page(R("["), R("]")))
        Assert.True(Grade("3.6.2", Write(P("a"), settings:="", footer:=page(R("["), R("]"))), answer))
        ' The field without brackets fails, as does a document with no footer.
        Assert.False(Grade("3.6.2", Write(P("a"), settings:="", footer:=page("", "")), answer))
        Assert.False(Grade("3.6.2", Write(P("a"), settings:=""), answer))
    End Sub

    <Fact>
    Public Sub Task3_6_3()
        ' Eight paragraphs, with headings at even indices and items at odd ones.
        Dim texts = {"宿泊施設", "本館", "大浴場×2、食堂、娯楽室", "別館", "中浴場×2、小浴場×4、娯楽室", "バンガロー", "キッチン、トイレ（浴場は本館または別館を利用）", "テント"}
        ' Odd indices get numbering 1, so 本館, 別館, バンガロー and テント (indices 1, 3, 5 and 7) are the
        ' listed items.
        Dim listed = Function(numbering As String) Write(String.Concat(texts.Select(Function(t, i) P(t, If(i Mod 2 = 1, "<w:pPr><w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr></w:pPr>", "")))),
            numbering:=numbering)
        ' One abstract bullet level takes its picture from numPicBullet 0. title is the image
        ' title: Leaf_bp for the answer, and Star_bp fails.
        Dim doc = Function(title As String) listed("<w:numPicBullet w:numPicBulletId=""0""><w:pict><v:shape><v:imagedata o:title=""" & title & """/></v:shape></w:pict></w:numPicBullet><w:abstractNum w:abstractNumId=""0"">" &
                "<w:lvl w:ilvl=""0""><w:numFmt w:val=""bullet""/><w:lvlPicBulletId w:val=""0""/></w:lvl></w:abstractNum><w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num>")
        Dim answer = doc("Leaf_bp")
        Assert.True(Grade("3.6.3", doc("Leaf_bp"), answer))
        Assert.False(Grade("3.6.3", doc("Star_bp"), answer))
        ' No bullets, or bullets of a symbol.
        Assert.False(GradeUnlogged("3.6.3", Write(String.Concat(texts.Select(Function(t) P(t)))), answer))
        ' A bullet list using a character instead of a picture fails.
        Assert.False(GradeUnlogged("3.6.3", listed("<w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0""><w:numFmt w:val=""bullet""/><w:lvlText w:val=""●""/></w:lvl></w:abstractNum>" &
            "<w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num>"), answer))
    End Sub

    <Fact>
    Public Sub Task3_6_4()
        ' w is the attribute text of tblW, so the test varies value and type together; 5000 pct
        ' passes and 0 auto fails.
        Dim doc = Function(w As String) Write(Tbl("<w:tblPr><w:tblW " & w & "/></w:tblPr>", Cell("本館・別館")))
        Dim answer = doc("w:w=""5000"" w:type=""pct""")
        Assert.True(Grade("3.6.4", doc("w:w=""5000"" w:type=""pct"""), answer))
        Assert.False(Grade("3.6.4", doc("w:w=""0"" w:type=""auto"""), answer))
    End Sub

    <Fact>
    Public Sub Task3_6_5()
        Const Fee = "宿泊料、施設使用料は原則として無料です。"
        ' An empty bookmark named 重要 at the paragraph start; the paragraph without it fails.
        Dim mark = "<w:bookmarkStart w:id=""0"" w:name=""重要""/><w:bookmarkEnd w:id=""0""/>"
        Dim answer = Write(Para(mark, R(Fee)))
        Assert.True(Grade("3.6.5", Write(Para(mark, R(Fee))), answer))
        Assert.False(Grade("3.6.5", Write(Para(R(Fee))), answer))
    End Sub

    <Fact>
    Public Sub Task3_7_1()
        ' The cover is a document-part content control of the Cover Pages gallery holding an
        ' anchored shape. The shape's text box wraps the title in a content control with the sdtPr
        ' given, and P("a") follows the cover control.
        Dim coverOf = Function(sdtPr As String, spPr As String) Write("<w:sdt><w:sdtPr><w:docPartObj><w:docPartGallery w:val=""Cover Pages""/><w:docPartUnique/></w:docPartObj></w:sdtPr><w:sdtContent>" &
            Para(Drawing(Shape(spPr, "<w:sdt><w:sdtPr>" & sdtPr & "</w:sdtPr><w:sdtContent>" & P("歴史入門") &
            "</w:sdtContent></w:sdt>"), Wps, pos:="<wp:extent cx=""6858000"" cy=""7068185""/>")) & "</w:sdtContent></w:sdt>" & P("a"))
        ' Fixes the shape's xfrm, so only sdtPr varies.
        Dim cover = Function(sdtPr As String) coverOf(sdtPr, "<a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""5753100"" cy=""146304""/></a:xfrm>")
        Dim answer = cover("<w:alias w:val=""タイトル""/>")
        Assert.True(Grade("3.7.1", cover("<w:alias w:val=""タイトル""/>"), answer))
        ' A control still marked as showing its placeholder fails.
        Assert.False(Grade("3.7.1", cover("<w:alias w:val=""タイトル""/><w:showingPlcHdr/>"), answer))
        ' No graphic of the cover's size.
        Assert.False(GradeUnlogged("3.7.1", coverOf("<w:alias w:val=""タイトル""/>", ""), answer))
    End Sub

    <Fact>
    Public Sub Task3_7_2()
        Const Quote = "「九月二十日のころ、ある人に誘はれたてまつりて、明けくるまで月見ありくことはべりしに、・・・妻戸を今少しおしあけて月見るけしきなり。」"
        ' The styles argument defines character style a5, named Quote Char; rPr goes on the quote
        ' run only, and without rStyle the case fails.
        Dim doc = Function(rPr As String) Write(P("たとえば、") & Para(R(Quote, rPr), R("（徒然草　第三十二段）")), styles:="<w:style w:type=""character"" w:styleId=""a5"">" &
            "<w:name w:val=""Quote Char""/><w:rPr><w:i/><w:iCs/><w:color w:val=""404040"" w:themeColor=""text1"" w:themeTint=""BF""/></w:rPr></w:style>")
        Dim answer = doc("<w:rStyle w:val=""a5""/>")
        Assert.True(Grade("3.7.2", doc("<w:rStyle w:val=""a5""/>"), answer))
        Assert.False(Grade("3.7.2", doc(""), answer))
    End Sub

    <Fact>
    Public Sub Task3_7_3()
        Dim mark = "<w:highlight w:val=""yellow""/>"
        Dim answer = Write(Para(R("今回の"), R("科学調査結果", mark), R("をまとめます。")))
        Assert.True(Grade("3.7.3", Write(Para(R("今回の"), R("科学調査結果", mark), R("をまとめます。"))), answer))
        Assert.False(Grade("3.7.3", Write(Para(R("今回の科学調査結果をまとめます。"))), answer))
        ' Highlighting the preceding run as well fails, so the neighbours must stay plain; one
        ' unsplit run also fails.
        Assert.False(Grade("3.7.3", Write(Para(R("今回の", mark), R("科学調査結果", mark), R("をまとめます。"))), answer))
        Assert.False(GradeUnlogged("3.7.3", Write(P("a")), answer))
    End Sub

    <Fact>
    Public Sub Task3_7_4()
        ' A picture whose effectLst wraps effect, followed by P("a").
        Dim doc = Function(effect As String) Write(Para(Drawing(Picture("図 1", spPr:="<a:effectLst>" & effect & "</a:effectLst>"))) & P("a"))
        ' A reflection effect is the answer; an empty effect list fails.
        Dim reflection = "<a:reflection blurRad=""6350"" stA=""52000"" endA=""300"" endPos=""35000"" dir=""5400000"" sy=""-100000"" algn=""bl"" rotWithShape=""0""/>"
        Dim answer = doc(reflection)
        Assert.True(Grade("3.7.4", doc(reflection), answer))
        Assert.False(Grade("3.7.4", doc(""), answer))
    End Sub

End Class

''' <summary>The tasks of project 3 that read the user's files: they run one at a time.</summary>
<Collection("UserSettings")>
Public Class Project3UserSettingsTests

    <Fact>
    Public Sub Task3_5_4()
        ' Word's user-wide UI file under local application data, which this test writes and must
        ' restore.
        Dim officeUi = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Office", "Word.officeUI")
        ' Adds a quick access toolbar part to a plain document, with one visible print preview
        ' control.
        Dim qat = Function() AddPart(Of QuickAccessToolbarCustomizationsPart)(Write(P("a")), "<mso:customUI xmlns:mso=""http://schemas.microsoft.com/office/2006/01/customui"">" &
            "<mso:ribbon><mso:qat><mso:documentControls><mso:control idQ=""mso:PrintPreviewAndPrint"" visible=""true""/></mso:documentControls></mso:qat></mso:ribbon></mso:customUI>", True)
        Dim answer = qat()
        ' Makes sure the folder exists, so WriteAllText below does not fail on a missing
        ' directory.
        Directory.CreateDirectory(Path.GetDirectoryName(officeUi))
        ' Keeps the file's text, or Nothing when it is absent, so the Finally block can put back
        ' exactly what was there.
        Dim before = If(File.Exists(officeUi), File.ReadAllText(officeUi), Nothing)
        ' The graded cases start with no user file; File.Delete does nothing when the file is
        ' absent.
        File.Delete(officeUi)
        Try
            Assert.True(Grade("3.5.4", qat(), answer))
            Assert.False(Grade("3.5.4", Write(P("a")), answer))
            ' Added for all documents in Word's own file instead: a mistake, in the real exam too.
            File.WriteAllText(officeUi, "<mso:customUI xmlns:mso=""http://schemas.microsoft.com/office/2009/07/customui""><mso:ribbon><mso:qat><mso:sharedControls>" &
                "<mso:control idQ=""mso:PrintPreviewAndPrint"" visible=""true""/></mso:sharedControls></mso:qat></mso:ribbon></mso:customUI>")
            ' The submission is built the same way as the one that passed earlier; only the user
            ' file and real:=True differ, and False is expected.
            Assert.False(Grade("3.5.4", qat(), answer, real:=True))
        Finally
            ' Restores the earlier state: deletes the file if there was none, and otherwise writes
            ' the saved text back.
            If before Is Nothing Then File.Delete(officeUi) Else File.WriteAllText(officeUi, before)
        End Try
    End Sub

End Class
