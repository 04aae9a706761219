Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' Tasks 1.x graded through the example: each passes on a work where it is done and fails on one
''' where it is not, beside a model answer (a copy of the done work unless one is given).
''' </summary>
Public Class Project1Tests

    ''' <summary>
    ''' Passed by Shape as the graphicData uri, marking the graphic's content as a wps:wsp shape.
    ''' </summary>
    Private Const Wps As String = "http://schemas.microsoft.com/office/word/2010/wordprocessingShape"
    ''' <summary>
    ''' Serves as the xmlns of the diagram colour and style definitions, and as the graphicData uri
    ''' of the empty diagram in task 1.5.1.
    ''' </summary>
    Private Const Dgm As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"

    ''' <summary>Grades the done and the not-done work, in real mode too where asked.</summary>
    Friend Shared Sub Check(task As String, done As String, notDone As String, Optional answer As String = Nothing, Optional real As Boolean = False)
        ' The answer defaults to a copy of the done work at its own path plus ".answer.docx", so
        ' x.docx gives x.docx.answer.docx.
        If answer Is Nothing Then
            answer = done & ".answer.docx"
            File.Copy(done, answer)
        End If
        Assert.True(Grade(task, done, answer), task & " done")
        Assert.False(Grade(task, notDone, answer), task & " not done")
        ' Real mode grades the same pair again, with "real" appended to the verify arguments.
        If real Then
            Assert.True(Grade(task, done, answer, True), task & " done, real")
            Assert.False(Grade(task, notDone, answer, True), task & " not done, real")
        End If
    End Sub

    ''' <summary>A paragraph of runs, each run given by its inside.</summary>
    Private Shared Function Para(ParamArray runs As String()) As String
        ' Each argument is the whole inside of a w:r, so callers write w:t and w:rPr themselves:
        ' Para("<w:t>x</w:t>") gives <w:p><w:r><w:t>x</w:t></w:r></w:p>, without the xml:space
        ' that P adds.
        Return "<w:p>" & String.Concat(runs.Select(Function(r) "<w:r>" & r & "</w:r>")) & "</w:p>"
    End Function

    ''' <summary>A table; each row is its cells' texts split by "|", each cell with the cell properties.</summary>
    Private Shared Function Tbl(properties As String, cellProperties As String, ParamArray rows As String()) As String
        ' properties follows w:tbl directly, so it must be a whole w:tblPr or empty, and no
        ' w:tblGrid is written; the row "品名|価格" splits into two w:tc, each holding cellProperties
        ' and then P of its text.
        Return "<w:tbl>" & properties & String.Concat(rows.Select(Function(row) "<w:tr>" &
            String.Concat(row.Split("|"c).Select(Function(text) "<w:tc>" & cellProperties & P(text) & "</w:tc>")) & "</w:tr>")) & "</w:tbl>"
    End Function

    ''' <summary>A drawing: kind is inline or anchor.</summary>
    Private Shared Function Drawing(kind As String, inside As String) As String
        Return "<w:drawing><wp:" & kind & ">" & inside & "</wp:" & kind & "></w:drawing>"
    End Function

    ''' <summary>
    ''' Offsets are in EMUs, measured from the column and from the paragraph; the pair belongs only
    ''' inside wp:anchor.
    ''' </summary>
    Private Shared Function Position(horizontal As Long, vertical As Long) As String
        Return "<wp:positionH relativeFrom=""column""><wp:posOffset>" & horizontal & "</wp:posOffset></wp:positionH>" &
            "<wp:positionV relativeFrom=""paragraph""><wp:posOffset>" & vertical & "</wp:posOffset></wp:positionV>"
    End Function

    Private Shared Function Graphic(uri As String, inside As String) As String
        Return "<a:graphic><a:graphicData uri=""" & uri & """>" & inside & "</a:graphicData></a:graphic>"
    End Function

    ''' <summary>A picture with its name and shape properties.</summary>
    Private Shared Function Pic(name As String, Optional shape As String = "") As String
        ' Every picture gets cNvPr id 1; shape goes inside pic:spPr, which is where task 1.2.4
        ' puts its glow.
        Return Graphic("http://schemas.openxmlformats.org/drawingml/2006/picture", "<pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name &
            """/><pic:cNvPicPr/></pic:nvPicPr><pic:spPr>" & shape & "</pic:spPr></pic:pic>")
    End Function

    ''' <summary>A shape with its shape properties and, where given, the paragraphs of its text box.</summary>
    Private Shared Function Shape(shapeProperties As String, Optional paragraphs As String = Nothing) As String
        ' The text box appears only when paragraphs are given; an empty wps:bodyPr always closes
        ' the shape.
        Return Graphic(Wps, "<wps:wsp><wps:spPr>" & shapeProperties & "</wps:spPr>" &
            If(paragraphs Is Nothing, "", "<wps:txbx><w:txbxContent>" & paragraphs & "</w:txbxContent></wps:txbx>") & "<wps:bodyPr/></wps:wsp>")
    End Function

    ''' <summary>
    ''' The Choice requires the wps prefix; the fallback is inserted as given, empty in task 1.4.1
    ''' and a VML oval in task 1.7.1.
    ''' </summary>
    Private Shared Function Alternate(choice As String, fallback As String) As String
        Return "<mc:AlternateContent><mc:Choice Requires=""wps"">" & choice & "</mc:Choice><mc:Fallback>" & fallback & "</mc:Fallback></mc:AlternateContent>"
    End Function

    <Fact>
    Public Sub Task1_1_1_LastSection()
        ' Twips: the last section's 11906 by 16838, turned round and marked landscape.
        Dim landscape = "<w:pgSz w:w=""16838"" w:h=""11906"" w:orient=""landscape""/>"
        Dim grid = "<w:docGrid w:type=""lines"" w:linePitch=""360""/>"
        ' The sectPr in the first paragraph ends a landscape section; the body's own sectPr makes
        ' the last section portrait, with right and bottom at 1701 and top and left taken from
        ' margin.
        Dim done = Function(margin As String) Write("<w:p w:rsidR=""00A1""><w:pPr><w:sectPr>" & landscape & "</w:sectPr></w:pPr></w:p>" &
            "<w:p w:rsidR=""00B2""/><w:sectPr w:rsidR=""00B2""><w:pgSz w:w=""11906"" w:h=""16838""/><w:pgMar w:top=""" & margin & """ w:right=""1701"" w:bottom=""1701"" w:left=""" & margin & """/>" & grid & "</w:sectPr>")
        Dim answer = done("1440")
        ' The not-done work has a single section, the landscape one.
        Check("1.1.1", done("1440"), Write("<w:p w:rsidR=""00A1""/><w:sectPr w:rsidR=""00A1"">" & landscape & grid & "</w:sectPr>"), answer)
        ' The new section is right but its top and left margins are not the answer's.
        Assert.False(Grade("1.1.1", done("720"), answer))
    End Sub

    <Fact>
    Public Sub Task1_1_2_Replace()
        Check("1.1.2", Write(P("袖の編み方")), Write(P("そでの編み方")))
    End Sub

    <Fact>
    Public Sub Task1_1_3_IndentAndSpacing()
        Dim title = P("手編みセーターの作り方")
        ' Line spacing of 360 with rule auto, and a left indent given both as 200 hundredths of a
        ' character and as 420 twips.
        Dim done = title & P("毛糸を用意します。", "<w:pPr><w:spacing w:line=""360"" w:lineRule=""auto""/><w:ind w:leftChars=""200"" w:left=""420""/></w:pPr>")
        Check("1.1.3", Write(done), Write(title & P("毛糸を用意します。")))
        ' Spacing before the paragraph only, with no line spacing.
        Assert.False(GradeUnlogged("1.1.3", Write(title & P("毛糸を用意します。", "<w:pPr><w:spacing w:before=""120""/><w:ind w:leftChars=""200"" w:left=""420""/></w:pPr>")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task1_1_4_Columns()
        ' The first sectPr ends a continuous section before the two text paragraphs; the last
        ' sectPr ends their section, with two unequal columns of 5000 and 3000 twips.
        Dim body = "<w:p><w:pPr><w:sectPr><w:type w:val=""continuous""/></w:sectPr></w:pPr></w:p>" & P("必要な道具と素材") & P("目数段数カウンター") &
            "<w:p><w:pPr><w:sectPr><w:type w:val=""continuous""/><w:cols w:num=""2"" w:equalWidth=""0""><w:col w:w=""5000""/><w:col w:w=""3000""/></w:cols></w:sectPr></w:pPr></w:p>"
        ' Only the first column's width differs: 2000 instead of 5000.
        Check("1.1.4", Write(body), Write(body.Replace("5000", "2000")))
        ' Two equal columns (no equalWidth), and one column (no num).
        For Each columns In {"<w:cols w:num=""2"" w:space=""425""/>", "<w:cols w:space=""425""/>"}
            ' The greedy pattern spans the body's one w:cols element, so each self-closing variant
            ' replaces it whole while the continuous type stays.
            Assert.False(GradeUnlogged("1.1.4", Write(Text.RegularExpressions.Regex.Replace(body, "<w:cols .*</w:cols>", columns)), Write(body)))
        Next
    End Sub

    <Fact>
    Public Sub Task1_1_6_PageBorders()
        ' Top, left, bottom and right each get a double line of size 4 and space 24, measured from
        ' the page edge; the not-done work has an empty sectPr.
        Dim borders = "<w:sectPr><w:pgBorders w:offsetFrom=""page"">" & String.Concat({"top", "left", "bottom", "right"}.Select(
            Function(side) "<w:" & side & " w:val=""double"" w:sz=""4"" w:space=""24"" w:color=""auto""/>")) & "</w:pgBorders></w:sectPr>"
        Check("1.1.6", Write(P("a") & borders), Write(P("a") & "<w:sectPr/>"))
    End Sub

    <Fact>
    Public Sub Task1_2_1_Endnote()
        ' Character style a5, and id 1, which matches the w:endnote in note.
        Dim reference = "<w:rPr><w:rStyle w:val=""a5""/></w:rPr><w:endnoteReference w:id=""1""/>"
        Dim note = "<w:endnote w:id=""1"">" & Para("<w:rPr><w:rStyle w:val=""a5""/></w:rPr><w:endnoteRef/>", "<w:t xml:space=""preserve""> 石灰を多めに混ぜる</w:t>") & "</w:endnote>"
        ' endnotes:= writes note into an EndnotesPart; the not-done work has neither that part nor
        ' the reference.
        Check("1.2.1", Write(Para("<w:t>土と石灰の混合</w:t>", reference), endnotes:=note), Write(P("土と石灰の混合")))
        ' The run after the text holds no endnote reference.
        Assert.False(GradeUnlogged("1.2.1", Write(Para("<w:t>土と石灰の混合</w:t>", "<w:t>です</w:t>")), Write(Para("<w:t>土と石灰の混合</w:t>", reference), endnotes:=note)))
    End Sub

    <Fact>
    Public Sub Task1_2_2_CopiedFormat()
        ' Bold and colour 00B050 format the paragraph mark, inside w:pPr; the text run that P
        ' writes has no rPr.
        Dim mark = "<w:pPr><w:rPr><w:b/><w:color w:val=""00B050""/></w:rPr></w:pPr>"
        ' The first heading always has mark; target goes only to the other two headings.
        Dim body = Function(target As String) P("人気の野菜ベスト3", mark) & P("トマト") & P("野菜作りのポイント", target) & P("水やり") & P("野菜の収穫時期", target) & P("夏")
        Check("1.2.2", Write(body(mark)), Write(body("")))
        ' A neighbour's paragraph mark has properties without bold, as in the answer.
        Dim neighbour = body(mark).Replace(P("トマト"), P("トマト", "<w:pPr><w:rPr><w:sz w:val=""24""/></w:rPr></w:pPr>"))
        ' Both files carry a size-only mark on トマト and grading must still pass, so such a mark
        ' between the headings is not held against the work.
        Assert.True(Grade("1.2.2", Write(neighbour), Write(neighbour)))
    End Sub

    <Fact>
    Public Sub Task1_2_3_SmartArtColors()
        ' Each call writes a new document and adds a DiagramColorsPart to its main part, with one
        ' fill list shared by node0 and node1; AddPart returns the path, so the lambda yields a
        ' file.
        Dim colors = Function(category As String, fill As String) AddPart(Of DiagramColorsPart)(Write(P("a")), "<dgm:colorsDef xmlns:dgm=""" & Dgm &
            """ xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><dgm:catLst><dgm:cat type=""" & category & """ pri=""10100""/></dgm:catLst>" &
            String.Concat({"node0", "node1"}.Select(Function(name) "<dgm:styleLbl name=""" & name & """><dgm:fillClrLst meth=""repeat"">" & fill & "</dgm:fillClrLst></dgm:styleLbl>")) & "</dgm:colorsDef>")
        ' Done is category colorful with accent2 and accent3 fills; not-done is category accent1
        ' with an accent1 fill.
        Check("1.2.3", colors("colorful", "<a:schemeClr val=""accent2""/><a:schemeClr val=""accent3""/>"), colors("accent1", "<a:schemeClr val=""accent1""/>"))
    End Sub

    <Fact>
    Public Sub Task1_2_4_Glow()
        ' A glow of radius 101600 EMUs in accent6, modified by satMod and alpha; Pic puts it into
        ' pic:spPr.
        Dim glow = "<a:effectLst><a:glow rad=""101600""><a:schemeClr val=""accent6""><a:satMod val=""175000""/><a:alpha val=""40000""/></a:schemeClr></a:glow></a:effectLst>"
        Check("1.2.4", Write(Para(Drawing("inline", Pic("じょうろ.png", glow)))), Write(Para(Drawing("inline", Pic("じょうろ.png")))))
    End Sub

    <Fact>
    Public Sub Task1_2_5_TightWrap()
        ' An anchored picture, 900000 EMUs square, after a plain paragraph; only the wrap element
        ' varies, tight for done and square for not-done.
        Dim body = Function(wrap As String) P("害虫") & Para(Drawing("anchor", Position(100000, 200000) & "<wp:extent cx=""900000"" cy=""900000""/>" & wrap & Pic("てんとう虫.png")))
        Check("1.2.5", Write(body("<wp:wrapTight wrapText=""bothSides""/>")), Write(body("<wp:wrapSquare wrapText=""bothSides""/>")))
    End Sub

    <Fact>
    Public Sub Task1_3_1_TextBox()
        ' An anchored rectangle at 0,0 with one red run in its text box; top-and-bottom wrap is
        ' done, square is not.
        Dim body = Function(wrap As String) Para(Drawing("anchor", Position(0, 0) & wrap &
            Shape("<a:prstGeom prst=""rect""/>", Para("<w:rPr><w:color w:val=""FF0000""/></w:rPr><w:t>バザーのお知らせ</w:t>"))))
        Check("1.3.1", Write(body("<wp:wrapTopAndBottom/>")), Write(body("<wp:wrapSquare wrapText=""bothSides""/>")))
        ' The trainee's text shadow has a theme colour, the answer's an RGB one.
        Dim shadow = Function(color As String) Write(body("<wp:wrapTopAndBottom/>").Replace("<w:color w:val=""FF0000""/>", "<w:color w:val=""FF0000""/><w14:shadow w14:blurRad=""38100"" " &
            "w14:dist=""19050"" w14:dir=""2700000"" w14:sx=""100000"" w14:sy=""100000"" w14:kx=""0"" w14:ky=""0"" w14:algn=""tl"">" & color & "</w14:shadow>"))
        ' The shadow sits beside the red colour in both files, so only its colour element differs,
        ' and grading must fail.
        Assert.False(GradeUnlogged("1.3.1", shadow("<w14:schemeClr w14:val=""tx1""/>"), shadow("<w14:srgbClr w14:val=""000000""/>")))
    End Sub

    <Fact>
    Public Sub Task1_3_2_CellWidths()
        ' Each cell is 2000 wide, read as twips with dxa or as an automatic width with auto.
        Dim table = Function(type As String) Tbl("", "<w:tcPr><w:tcW w:w=""2000"" w:type=""" & type & """/></w:tcPr>", "品名|価格", "紙|100")
        Check("1.3.2", Write(table("dxa")), Write(table("auto")), real:=True)
        ' Real mode: no table, or fewer rows than the answer's.
        Assert.False(GradeUnlogged("1.3.2", Write(P("a")), Write(table("dxa")), True))
        ' A one-row table against the two-row answer, in real mode.
        Assert.False(GradeUnlogged("1.3.2", Write(Tbl("", "<w:tcPr><w:tcW w:w=""2000"" w:type=""dxa""/></w:tcPr>", "品名|価格")), Write(table("dxa")), True))
    End Sub

    <Fact>
    Public Sub Task1_3_3_Rows()
        ' Both works open with this one-cell table and an empty paragraph, so only the second
        ' table's rows differ: three when done, two when not.
        Dim first = Tbl("", "", "講座") & P("")
        Check("1.3.3", Write(first & Tbl("", "", "品名|価格", "紙|100", "鉛筆|50")), Write(first & Tbl("", "", "品名|価格", "紙|100")))
    End Sub

    <Fact>
    Public Sub Task1_3_4_RowHeight()
        ' rowProperties goes before the row's only cell; done fixes the height at exactly 567
        ' twips.
        Dim table = Function(rowProperties As String) "<w:tbl><w:tblGrid><w:gridCol w:w=""2000""/></w:tblGrid><w:tr>" & rowProperties & "<w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>"
        Check("1.3.4", Write(table("<w:trPr><w:trHeight w:val=""567"" w:hRule=""exact""/></w:trPr>")), Write(table("")))
    End Sub

    <Fact>
    Public Sub Task1_4_1_Caption()
        Dim picture = Drawing("inline", "<wp:docPr id=""1"" name=""図 1""/>" & Pic("neko2_bp.jpg"))
        ' A text box anchored 500000 EMUs below the paragraph, inside AlternateContent with an
        ' empty fallback, placed as a run beside the picture's run.
        Dim caption = Alternate(Drawing("anchor", Position(0, 500000) & Shape("<a:prstGeom prst=""rect""/>", P("図 2ロシアンブルー"))), "")
        Check("1.4.1", Write(Para(picture, caption)), Write(Para(picture)))
        ' The caption's text box is inline, so it has no anchor.
        Dim inline = Alternate(Drawing("inline", Shape("<a:prstGeom prst=""rect""/>", P("図 2ロシアンブルー"))), "")
        ' The same text box made inline, without Position.
        Assert.False(GradeUnlogged("1.4.1", Write(Para(picture, inline)), Write(Para(picture, caption))))
    End Sub

    <Fact>
    Public Sub Task1_4_2_EmphasisStyle()
        ' Defaults a and a0, and character style a3, which is italic.
        Dim styles = "<w:style w:type=""paragraph"" w:default=""1"" w:styleId=""a""><w:name w:val=""Normal""/></w:style>" &
            "<w:style w:type=""character"" w:default=""1"" w:styleId=""a0""><w:name w:val=""Default Paragraph Font""/></w:style>" &
            "<w:style w:type=""character"" w:styleId=""a3""><w:name w:val=""Emphasis""/><w:rPr><w:i/></w:rPr></w:style>"
        Dim body = Function(mark As String) P("猫の習性") & P("気まぐれです。", "<w:pPr><w:rPr>" & mark & "</w:rPr></w:pPr>") &
            P("猫の身体") & P("柔らかいです。", "<w:pPr><w:rPr>" & mark & "</w:rPr></w:pPr>")
        ' Both make the body paragraphs' marks italic: done through style a3, not-done through a
        ' direct w:i.
        Check("1.4.2", Write(body("<w:rStyle w:val=""a3""/>"), styles), Write(body("<w:i/>"), styles))
    End Sub

    <Fact>
    Public Sub Task1_4_3_PageNumber()
        ' A bottom-of-page number control: a PAGE field written as begin, instruction, separate,
        ' result and end runs, then " | ページ". justification sets w:jc, where right is done and
        ' center is not.
        Dim footer = Function(justification As String) "<w:sdt><w:sdtPr><w:docPartObj><w:docPartGallery w:val=""Page Numbers (Bottom of Page)""/><w:docPartUnique/>" &
            "</w:docPartObj></w:sdtPr><w:sdtContent><w:p><w:pPr><w:jc w:val=""" & justification & """/></w:pPr><w:r><w:fldChar w:fldCharType=""begin""/></w:r>" &
            "<w:r><w:instrText xml:space=""preserve"">PAGE   \* MERGEFORMAT</w:instrText></w:r><w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>1</w:t></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""end""/></w:r><w:r><w:t xml:space=""preserve""> | ページ</w:t></w:r></w:p></w:sdtContent></w:sdt>"
        Check("1.4.3", Write(P("a"), footer:=footer("right")), Write(P("a"), footer:=footer("center")))
    End Sub

    <Fact>
    Public Sub Task1_4_4_Source()
        ' One book source whose tag the citation names, with author, title, year and publisher;
        ' only the year varies.
        Dim sources = Function(year As String) "<b:Sources xmlns:b=""http://schemas.openxmlformats.org/officeDocument/2006/bibliography""><b:Source><b:Tag>山田太16</b:Tag>" &
            "<b:SourceType>Book</b:SourceType><b:Author><b:Author><b:NameList><b:Person><b:Last>山田</b:Last><b:First>太郎</b:First></b:Person></b:NameList></b:Author></b:Author>" &
            "<b:Title>猫の不思議</b:Title><b:Year>" & year & "</b:Year><b:Publisher>ねずみ出版</b:Publisher></b:Source></b:Sources>"
        Dim cited = Para("<w:t>名残だそうです。</w:t>", "<w:fldChar w:fldCharType=""begin""/>", "<w:instrText xml:space=""preserve""> CITATION 山田太16 \l 1041 </w:instrText>",
            "<w:fldChar w:fldCharType=""separate""/>", "<w:t>[山田太郎 2016]</w:t>", "<w:fldChar w:fldCharType=""end""/>")
        ' customXml:= writes a bibliography custom XML part; the not-done work has no citation and
        ' a source year of 2014.
        Dim done = Write(cited, customXml:=sources("2016"))
        Check("1.4.4", done, Write(P("名残だそうです。"), customXml:=sources("2014")))
        ' The source is added but no citation is inserted; and no source at all.
        Assert.False(Grade("1.4.4", Write(P("名残だそうです。"), customXml:=sources("2016")), done))
        ' With customXml left as Nothing, Write adds no custom XML part.
        Assert.False(GradeUnlogged("1.4.4", Write(cited), done))
        ' The source lacks its author, title, year or publisher.
        For Each field In {"Author", "Title", "Year", "Publisher"}
            ' The greedy pattern runs from the first opening tag to the last closing tag, so for
            ' Author it drops the whole nested author.
            Assert.False(GradeUnlogged("1.4.4", Write(cited, customXml:=Text.RegularExpressions.Regex.Replace(sources("2016"), "<b:" & field & ">.*</b:" & field & ">", "")), done))
        Next
    End Sub

    <Fact>
    Public Sub Task1_5_1_SmartArtStyle()
        Dim layout = "<dsp:drawing xmlns:dsp=""http://schemas.microsoft.com/office/drawing/2008/diagram"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><dsp:spTree>" &
            String.Concat({"企画", "実施"}.Select(Function(text) "<dsp:sp><dsp:txBody><a:p><a:r><a:t>" & text & "</a:t></a:r></a:p></dsp:txBody></dsp:sp>")) & "</dsp:spTree></dsp:drawing>"
        ' An empty inline diagram graphic, then a persisted layout holding the texts 企画 and 実施,
        ' then a style part whose uniqueId ends in style. All go into one file because AddPart
        ' returns the path; 3d4 is done and simple1 is not.
        Dim work = Function(style As String) AddPart(Of DiagramStylePart)(AddPart(Of DiagramPersistLayoutPart)(Write(Para(Drawing("inline", Graphic(Dgm, "")))), layout),
            "<dgm:styleDef xmlns:dgm=""" & Dgm & """ uniqueId=""urn:microsoft.com/office/officeart/2005/8/quickstyle/" & style & """/>")
        Check("1.5.1", work("3d4"), work("simple1"))
    End Sub

    <Fact>
    Public Sub Task1_5_2_BookmarkParagraphs()
        Dim bookmark = Function(text As String) "<w:p><w:bookmarkStart w:id=""0"" w:name=""概要""/><w:r><w:t>" & text & "</w:t></w:r></w:p>"
        Dim last = "<w:p><w:r><w:t>各講座とも、お申込みの際に受講時の持ち物をご確認ください。</w:t></w:r><w:bookmarkEnd w:id=""0""/></w:p>"
        ' Bookmark 概要 ends in last. Done starts it at the fee paragraph, spanning two paragraphs;
        ' not-done starts it at a paragraph reading 概要, spanning three.
        Check("1.5.2", Write(bookmark("受講料は一律3,000円です。") & last), Write(bookmark("概要") & P("受講料は一律3,000円です。") & last))
    End Sub

    <Fact>
    Public Sub Task1_5_3_TableCaption()
        ' caption goes in the tblPr of a one-cell table; the done work names the table 次の表.
        Dim table = Function(caption As String) Tbl("<w:tblPr>" & caption & "</w:tblPr>", "", "a")
        Check("1.5.3", Write(table("<w:tblCaption w:val=""次の表""/>")), Write(table("")))
    End Sub

    <Fact>
    Public Sub Task1_5_4_Bold()
        Check("1.5.4", Write(Para("<w:rPr><w:b/></w:rPr><w:t>考察</w:t>") & "<w:p/>"), Write(P("考察") & "<w:p/>"))
    End Sub

    <Fact>
    Public Sub Task1_5_5_Subtitle()
        Check("1.5.5", Write(P("a"), subject:="野菜の育て方"), Write(P("a")))
    End Sub

    <Fact>
    Public Sub Task1_5_7_Inspect()
        ' A bibliography whose one source holds only its tag.
        Dim sources = "<b:Sources xmlns:b=""http://schemas.openxmlformats.org/officeDocument/2006/bibliography""><b:Source><b:Tag>俳句2014</b:Tag></b:Source></b:Sources>"
        Dim done = Write(P("a"), lastModifiedBy:="山田")
        ' The not-done work adds a header part reading 社外秘; both works share the last-modified-by
        ' value and are also graded in real mode.
        Check("1.5.7", done, Write(P("a"), header:=P("社外秘"), lastModifiedBy:="山田"), real:=True)
        ' A bibliography custom XML part still passes in real mode.
        Assert.True(Grade("1.5.7", Write(P("a"), customXml:=sources), done, True))
        ' Real mode: one custom XML part, not a bibliography.
        Assert.False(GradeUnlogged("1.5.7", Write(P("a"), customXml:="<x/>"), done, True))
    End Sub

    <Fact>
    Public Sub Task1_6_1_Note()
        Dim before = P("サンドペーパーの番手と用途は、次の表のとおりです。") & Tbl("", "", "番手|用途", "#240|空研ぎ")
        ' Done adds the note after the shared paragraph and table; both are also graded in real
        ' mode.
        Check("1.6.1", Write(before & P("※サンドペーパーは一般的な「空研ぎ用」を使います。弱く研ぐ場合は空研ぎでもかまいません。")), Write(before), real:=True)
    End Sub

    <Fact>
    Public Sub Task1_6_2_Hyperlink()
        ' w:anchor links to the bookmark 対応表 within the document, so no hyperlink relationship is
        ' needed.
        Dim link = "<w:p><w:hyperlink w:anchor=""対応表""><w:r><w:t>サンドペーパー対応表</w:t></w:r></w:hyperlink></w:p>"
        Check("1.6.2", Write(link & P("詳細な工程")), Write(P("サンドペーパー対応表") & P("詳細な工程")))
    End Sub

    <Fact>
    Public Sub Task1_6_3_NoNumbering()
        Dim body = Function(numbering As String) P("欠損を埋める", "<w:pPr><w:pStyle w:val=""a3""/>" & numbering & "</w:pPr>")
        ' Style a3 stays in both works; done drops the numPr for level 0 of numId 1.
        Check("1.6.3", Write(body("")), Write(body("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>")))
    End Sub

    <Fact>
    Public Sub Task1_6_4_ContinuedList()
        Dim numbered = Function(text As String, id As Integer) P(text, "<w:pPr><w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""" & id & """/></w:numPr></w:pPr>")
        ' Done gives both items numId 1, one list across the plain paragraph; not-done gives the
        ' second item numId 2, a separate list.
        Check("1.6.4", Write(numbered("研磨", 1) & P("仕上げ磨き") & numbered("塗装", 1)), Write(numbered("研磨", 1) & P("仕上げ磨き") & numbered("塗装", 2)))
    End Sub

    <Fact>
    Public Sub Task1_6_5_Theme()
        ' A theme part whose theme and whose colour, font and format schemes all carry name;
        ' Retrospect is done and Office is not.
        Dim work = Function(name As String) AddPart(Of ThemePart)(Write(P("a")), "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" name=""" & name &
            """><a:themeElements><a:clrScheme name=""" & name & """/><a:fontScheme name=""" & name & """/><a:fmtScheme name=""" & name & """/></a:themeElements></a:theme>")
        Check("1.6.5", work("Retrospect"), work("Office"))
    End Sub

    <Fact>
    Public Sub Task1_7_1_Oval()
        ' An ellipse anchored at -60000, 190000 EMUs and sized 1900000 by 300000, with no fill, a
        ' solid outline of color and a VML oval fallback; the text run follows in the same
        ' paragraph.
        Dim oval = Function(color As String) Para(Alternate(Drawing("anchor", Position(-60000, 190000) & "<wp:extent cx=""1900000"" cy=""300000""/>" &
            Shape("<a:prstGeom prst=""ellipse""/><a:noFill/><a:ln><a:solidFill><a:srgbClr val=""" & color & """/></a:solidFill></a:ln>")), "<w:pict><v:oval/></w:pict>"),
            "<w:t>おすすめのコース</w:t>")
        Check("1.7.1", Write(oval("FF0000")), Write(oval("0070C0")))
        ' The oval is filled.
        Assert.False(Grade("1.7.1", Write(oval("FF0000").Replace("<a:noFill/>", "<a:solidFill><a:srgbClr val=""FFFF00""/></a:solidFill>")), Write(oval("FF0000"))))
        ' The outline is the default one, none, or of a theme colour.
        For Each line In {"", "<a:ln><a:noFill/></a:ln>", "<a:ln><a:solidFill><a:schemeClr val=""accent1""/></a:solidFill></a:ln>"}
            ' Replacing the whole red w:ln gives no outline element, an unfilled outline, or an
            ' accent1 outline.
            Assert.False(GradeUnlogged("1.7.1", Write(oval("FF0000").Replace("<a:ln><a:solidFill><a:srgbClr val=""FF0000""/></a:solidFill></a:ln>", line)), Write(oval("FF0000"))))
        Next
    End Sub

    <Fact>
    Public Sub Task1_7_2_Highlight()
        ' Fifteen plain コース paragraphs come first; in the last paragraph, mark goes on セット and its
        ' コース, never on と.
        Dim body = Function(mark As String) String.Concat(Enumerable.Repeat(P("コース"), 15)) & Para(mark & "<w:t>セット</w:t>", "<w:t>と</w:t>", mark & "<w:t>コース</w:t>")
        Check("1.7.2", Write(body("<w:rPr><w:highlight w:val=""cyan""/></w:rPr>")), Write(body("")))
    End Sub

    <Fact>
    Public Sub Task1_7_3_RoundedTextBox()
        Dim texts = {"和阿土ビジネススクール", "電話番号0120-00-xxxx", "EmailToiawase@example.com "}
        ' A rounded rectangle holding one paragraph per text, each mark italic, in colour C00000
        ' and at size 28 half-points.
        Dim box = Para(Drawing("anchor", Shape("<a:prstGeom prst=""roundRect""/>",
            String.Concat(texts.Select(Function(text) P(text, "<w:pPr><w:rPr><w:i/><w:color w:val=""C00000""/><w:sz w:val=""28""/></w:rPr></w:pPr>"))))))
        ' The not-done work also repeats the first text as a paragraph after the box.
        Check("1.7.3", Write(box), Write(box & P(texts(0))), real:=True)
    End Sub

    <Fact>
    Public Sub Task1_7_4_CoverPage()
        ' A Cover Pages gallery control holding an anchored drawing that has only an extent.
        Dim cover = "<w:sdt><w:sdtPr><w:docPartObj><w:docPartGallery w:val=""Cover Pages""/><w:docPartUnique/></w:docPartObj></w:sdtPr><w:sdtContent>" &
            Para(Drawing("anchor", "<wp:extent cx=""2797810"" cy=""268605""/>")) & "</w:sdtContent></w:sdt>"
        ' Done puts the cover first and sets the title; not-done has neither.
        Check("1.7.4", Write(cover & P("本文"), title:="ビジネス研修"), Write(P("本文")))
        ' The first content control has no properties, or no gallery.
        For Each properties In {"", "<w:sdtPr><w:alias w:val=""メモ""/></w:sdtPr>"}
            ' Each variant puts a content control before the text and is graded against the done
            ' cover work.
            Assert.False(GradeUnlogged("1.7.4", Write("<w:sdt>" & properties & "<w:sdtContent>" & P("メモ") & "</w:sdtContent></w:sdt>" & P("本文")), Write(cover & P("本文"), title:="ビジネス研修")))
        Next
    End Sub

End Class

''' <summary>Task 1.5.6 reads the user's Word.officeUI.</summary>
<Collection("UserSettings")>
Public Class Project1SettingsTests

    ''' <summary>Runs the action with the file holding the text (absent where Nothing), then puts the file back as it was.</summary>
    Private Shared Sub WithFile(path As String, text As String, action As Action)
        ' Keeps the original bytes, or Nothing for an absent file, so Finally can restore either
        ' state.
        Dim before = If(File.Exists(path), File.ReadAllBytes(path), Nothing)
        Try
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            ' Nothing deletes the file, so the action sees none.
            If text Is Nothing Then File.Delete(path) Else File.WriteAllText(path, text)
            action()
        Finally
            ' Runs even if action throws: an absent file is deleted again, and an existing one
            ' gets its bytes back.
            If before Is Nothing Then File.Delete(path) Else File.WriteAllBytes(path, before)
        End Try
    End Sub

    <Fact>
    Public Sub Task1_5_6_ZoomTwoPagesForTheDocument()
        Dim toolbar = "<mso:customUI xmlns:mso=""http://schemas.microsoft.com/office/2006/01/customui""><mso:ribbon><mso:qat><mso:documentControls>" &
            "<mso:control idQ=""mso:ZoomTwoPages"" visible=""true""/></mso:documentControls></mso:qat></mso:ribbon></mso:customUI>"
        ' toPackage True adds the toolbar part to the package rather than to the main part.
        Dim done = AddPart(Of QuickAccessToolbarCustomizationsPart)(Write(P("a")), toolbar, True)
        Dim answer = AddPart(Of QuickAccessToolbarCustomizationsPart)(Write(P("a")), toolbar, True)
        ' The settings file that WithFile replaces and then restores.
        Dim officeUI = Path.Combine(Zalrovan.Mos.Mos2016.Core.FileUtility.GetOfficeUiSettingsDirectory().FullName, "Word.officeUI")
        ' With no Word.officeUI present, only the document part decides: done has the toolbar part
        ' and the plain work does not.
        WithFile(officeUI, Nothing, Sub() Project1Tests.Check("1.5.6", done, Write(P("a")), answer))
        ' Added for all documents instead: Word.officeUI shows it, which fails in the real exam too.
        WithFile(officeUI, toolbar.Replace("2006/01", "2009/07").Replace("documentControls", "sharedControls"),
                 Sub() Assert.False(Grade("1.5.6", done, answer, True)))
    End Sub

End Class
