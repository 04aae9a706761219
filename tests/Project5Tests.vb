Imports DocumentFormat.OpenXml.Packaging

''' <summary>Tasks 5.x through the example: the done work passes, the work not done fails.</summary>
Public Class Project5Tests

    ''' <summary>
    ''' A paragraph holding only a page-break run. 5.2.3 places it before or after the group to test
    ''' their order.
    ''' </summary>
    Private Const Page As String = "<w:p><w:r><w:br w:type=""page""/></w:r></w:p>"
    ''' <summary>
    ''' The cover's title text. 5.1.1 and 5.1.2 use it, and 5.1.1 also strips its paragraph.
    ''' </summary>
    Private Const Title As String = "社会人向けビジネス研修のご案内"

    Private Function Pr(inner As String) As String
        Return "<w:pPr>" & inner & "</w:pPr>"
    End Function

    Private Function Sect(inner As String) As String
        ' The sectPr goes inside a paragraph's pPr, which ends a section at that paragraph rather
        ' than at the body's end.
        Return Pr("<w:sectPr>" & inner & "</w:sectPr>")
    End Function

    Private Function NumPr() As String
        ' Numbers a paragraph at level 0 of numId 1, the only list instance that this class's
        ' Numbering defines.
        Return Pr("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>")
    End Function

    ''' <summary>
    ''' A single list instance, numId 1, on a level with lvlText %1. and a 420-twip hanging indent
    ''' but no numFmt.
    ''' </summary>
    Private Const Numbering As String = "<w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0""><w:start w:val=""1""/>" &
        "<w:lvlText w:val=""%1.""/><w:pPr><w:ind w:left=""420"" w:hanging=""420""/></w:pPr></w:lvl></w:abstractNum>" &
        "<w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num>"

    ''' <summary>A one-row table: its properties, its cells and, where given, its grid.</summary>
    Private Function Tbl(pr As String, cells As String, Optional grid As String = "") As String
        ' Unlike the Tbl in Project4Tests, this one always writes a tblPr, even when empty. The
        ' cells come in as raw markup from Tc, and the grid, when given, sits between tblPr and
        ' the row.
        Return "<w:tbl><w:tblPr>" & pr & "</w:tblPr>" & grid & "<w:tr>" & cells & "</w:tr></w:tbl>"
    End Function

    Private Function Tc(text As String, Optional pr As String = "") As String
        ' The optional tcPr must come before the paragraph, which is the schema's order inside
        ' w:tc.
        Return "<w:tc>" & pr & P(text) & "</w:tc>"
    End Function

    Private Function Grid(width As String) As String
        Return "<w:tblGrid><w:gridCol w:w=""" & width & """/></w:tblGrid>"
    End Function

    ''' <summary>A paragraph holding a drawing.</summary>
    Private Function Drw(inner As String) As String
        ' The drawing gets a paragraph of its own, so it can stand between other paragraphs of the
        ' body.
        Return "<w:p><w:r><w:drawing>" & inner & "</w:drawing></w:r></w:p>"
    End Function

    Private Function Anchor(graphicData As String, Optional position As String = "") As String
        ' The graphicData here has no uri. Position elements, when given, come before the graphic
        ' in the anchor.
        Return Drw("<wp:anchor>" & position & "<a:graphic><a:graphicData>" & graphicData & "</a:graphicData></a:graphic></wp:anchor>")
    End Function

    Private Function TextBox(inner As String) As String
        ' A text box with no shape properties and no wps namespace uri of its own.
        Return "<wps:wsp><wps:txbx><w:txbxContent>" & inner & "</w:txbxContent></wps:txbx></wps:wsp>"
    End Function

    ''' <summary>A picture named name, with the inside of its blip and its shape properties.</summary>
    Private Function Pic(name As String, Optional blip As String = "", Optional spPr As String = "") As String
        ' The picture's name goes in cNvPr, and the blip's inner content and optional spPr are
        ' spliced in raw. With the defaults, the picture has an empty blip and no spPr.
        Return "<a:graphic><a:graphicData><pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name & """/></pic:nvPicPr>" &
            "<pic:blipFill><a:blip>" & blip & "</a:blip></pic:blipFill>" & spPr & "</pic:pic></a:graphicData></a:graphic>"
    End Function

    ''' <summary>A block content control holding the paragraphs.</summary>
    Private Function Sdt(inner As String) As String
        Return "<w:sdt><w:sdtContent>" & inner & "</w:sdtContent></w:sdt>"
    End Function

    ''' <summary>A paragraph with a text box that holds a content control of the alias.</summary>
    Private Function AliasBox([alias] As String, Optional rPr As String = "") As String
        ' This text box is VML (w:pict/v:shape), not a wps shape. The control inside it shows its
        ' own alias as its text, and rPr, when given, goes before the alias in sdtPr.
        Return "<w:p><w:r><w:pict><v:shape><v:textbox><w:txbxContent><w:sdt><w:sdtPr>" & rPr & "<w:alias w:val=""" & [alias] & """/></w:sdtPr>" &
            "<w:sdtContent>" & P([alias]) & "</w:sdtContent></w:sdt></w:txbxContent></v:textbox></v:shape></w:pict></w:r></w:p>"
    End Function

    ''' <summary>The rPr of a run with a w14 shadow of the blur and a w14 outline.</summary>
    Private Function Effects(blur As String, Optional color As String = "") As String
        ' The outline is 9525 EMU wide, 0.75 point at 12700 EMU per point, in solid red. The
        ' optional color element comes first in the rPr, and the shadow's blur radius is the only
        ' required argument.
        Return "<w:rPr>" & color & "<w14:shadow w14:blurRad=""" & blur & """/><w14:textOutline w14:w=""9525"" w14:cap=""flat"" w14:cmpd=""sng"" w14:algn=""ctr"">" &
            "<w14:solidFill><w14:srgbClr w14:val=""FF0000""/></w14:solidFill></w14:textOutline></w:rPr>"
    End Function

    <Fact>
    Public Sub Task5_1_1()
        ' The cover page is a block content control holding a text box with the 要約 control in red.
        ' The title and 日時 follow it.
        Dim box = Sdt(AliasBox("要約", "<w:rPr><w:color w:val=""FF0000""/></w:rPr>")) & P(Title) & P("日時")
        Assert.True(Grade("5.1.1", Write(box), Write(box)))
        ' Only the title and 日時, with no cover, must fail.
        Assert.False(Grade("5.1.1", Write(P(Title) & P("日時")), Write(box)))
        ' No title, or a table after it: the mistake check fails without an exception.
        Assert.False(GradeUnlogged("5.1.1", Write(box.Replace(P(Title), "")), Write(box)))
        Assert.False(GradeUnlogged("5.1.1", Write(box.Replace(P("日時"), Tbl("", Tc("日時")))), Write(box)))
    End Sub

    <Fact>
    Public Sub Task5_1_2()
        ' The same Effects rPr goes on the paragraph mark and on the run. 38100 EMU is a 3-point
        ' blur.
        Dim done = "<w:p>" & Pr(Effects("38100")) & "<w:r>" & Effects("38100") & "<w:t>" & Title & "</w:t></w:r></w:p>" & P("日時")
        Dim answer = Write(done)
        Assert.True(Grade("5.1.2", Write(done), answer))
        ' Replace changes every 38100, in both rPr, to 50800 (4 points), and the work then fails.
        Assert.False(Grade("5.1.2", Write(done.Replace("38100", "50800")), answer))
        ' No title, a run without a shadow, or (under the paragraph's shadow) without an outline, fails without an exception.
        Assert.False(GradeUnlogged("5.1.2", Write(P("日時")), answer))
        Assert.False(GradeUnlogged("5.1.2", Write(P(Title, Pr("")) & P("日時")), answer))
        Assert.False(GradeUnlogged("5.1.2", Write(P(Title, Pr("<w:rPr><w14:shadow w14:blurRad=""38100""/></w:rPr>")) & P("日時")), answer))
    End Sub

    <Fact>
    Public Sub Task5_1_3()
        ' Two numbered paragraphs form the range that becomes a two-column section.
        Dim range = P("ビジネスマナー", NumPr()) & P("MS Office（応用）", NumPr())
        ' The first section ends at 概要 with a line grid. The range then forms a second section,
        ' ended by an empty paragraph whose sectPr sets two columns 425 twips apart with a
        ' separator line. 会場 falls into the last section.
        Dim done = P("概要", Sect("<w:docGrid w:type=""lines"" w:linePitch=""360""/>")) & range &
            P("", Sect("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>")) & P("会場")
        Assert.True(Grade("5.1.3", Write(done), Write(done)))
        ' The same paragraphs with no section properties must fail.
        Assert.False(Grade("5.1.3", Write(P("概要") & range & P("") & P("会場")), Write(done)))
        ' One column, as Word writes it (no w:num), after the range or at its end, fails without an exception.
        Assert.False(GradeUnlogged("5.1.3", Write(done.Replace("w:num=""2"" ", "")), Write(done)))
        Assert.False(GradeUnlogged("5.1.3", Write(P("概要", Sect("<w:docGrid w:type=""lines"" w:linePitch=""360""/>")) & range & "<w:sectPr><w:cols w:space=""425""/></w:sectPr>"), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_1_5()
        Dim text = "Word、Excelの基礎から活用までを実習し、ビジネスで役立つ文書作成とデータ活用方法を学びます。"
        ' The first cell is centered vertically, and the second spans two grid columns. Only the
        ' first cell's vAlign is dropped in the fail case that follows.
        Dim done = Tbl("", Tc("内容", "<w:tcPr><w:vAlign w:val=""center""/></w:tcPr>") & Tc(text, "<w:tcPr><w:gridSpan w:val=""2""/></w:tcPr>"))
        Assert.True(Grade("5.1.5", Write(done), Write(done)))
        Assert.False(Grade("5.1.5", Write(Tbl("", Tc("内容", "<w:tcPr/>") & Tc(text, "<w:tcPr><w:gridSpan w:val=""2""/></w:tcPr>"))), Write(done)))
        ' A table with no merged text cell and no vAlign fails.
        Assert.False(GradeUnlogged("5.1.5", Write(Tbl("", Tc("内容") & Tc("Word、Excel"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_1_6()
        ' Three VML text boxes, each holding a control named by its alias, all inside one block
        ' content control.
        Dim boxes = AliasBox("作成者") & AliasBox("要約") & AliasBox("タイトル")
        Assert.True(Grade("5.1.6", Write(Sdt(boxes)), Write(Sdt(boxes))))
        ' Adding a fourth box, サブタイトル, fails against the three-box answer, so an extra control
        ' counts.
        Assert.False(Grade("5.1.6", Write(Sdt(boxes & AliasBox("サブタイトル"))), Write(Sdt(boxes))))
    End Sub

    <Fact>
    Public Sub Task5_2_1()
        ' Top and bottom margins of 1440 twips, one inch each.
        Dim answer = Write(P("a") & "<w:sectPr><w:pgMar w:top=""1440"" w:bottom=""1440""/></w:sectPr>")
        Assert.True(Grade("5.2.1", Write(P("a") & "<w:sectPr><w:pgMar w:top=""1440"" w:bottom=""1440""/></w:sectPr>"), answer))
        ' Only the top margin changes, to 1985.
        Assert.False(Grade("5.2.1", Write(P("a") & "<w:sectPr><w:pgMar w:top=""1985"" w:bottom=""1440""/></w:sectPr>"), answer))
    End Sub

    <Fact>
    Public Sub Task5_2_2()
        ' The film grain effect sits in an a14 image layer inside the blip's extension list.
        Dim grain = "<a:extLst><a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect>" &
            "<a14:artisticFilmGrain/></a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst>"
        Dim answer = Write(Drw("<wp:inline><wp:docPr id=""1"" name=""img_02.jpg""/>" & Pic("img_02.jpg", grain) & "</wp:inline>"))
        Assert.True(Grade("5.2.2", Write(Drw("<wp:inline><wp:docPr id=""1"" name=""img_02.jpg""/>" & Pic("img_02.jpg", grain) & "</wp:inline>")), answer))
        ' The same picture without the effect must fail.
        Assert.False(Grade("5.2.2", Write(Drw("<wp:inline><wp:docPr id=""1"" name=""img_02.jpg""/>" & Pic("img_02.jpg") & "</wp:inline>")), answer))
    End Sub

    <Fact>
    Public Sub Task5_2_3()
        ' A group of size 3000 by 900 at the origin holds a text box with 4月1日オープン and a content
        ' control with 東京都港区. The anchor centers it on the margin.
        Dim group = Anchor("<wpg:wgp><wpg:grpSpPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""3000"" cy=""900""/></a:xfrm></wpg:grpSpPr>" &
            TextBox(P("4月1日オープン") & Sdt(P("東京都港区"))) & "</wpg:wgp>",
            "<wp:positionH relativeFrom=""margin""><wp:align>center</wp:align></wp:positionH>")
        Assert.True(Grade("5.2.3", Write(P("a") & Page & group), Write(P("a") & Page & group)))
        ' The group placed before the page break fails, so the group must follow the break.
        Assert.False(Grade("5.2.3", Write(P("a") & group & Page), Write(P("a") & Page & group)))
        ' No page break fails; a line break before the page break is skipped; text in one ungrouped shape fails without an exception.
        Assert.False(Grade("5.2.3", Write(P("a") & group), Write(P("a") & Page & group)))
        Assert.True(Grade("5.2.3", Write("<w:p><w:r><w:t>a</w:t><w:br/><w:t>b</w:t></w:r></w:p>" & Page & group), Write(P("a") & Page & group)))
        ' The same text box anchored on its own, outside any wpg group.
        Dim shape = Anchor(TextBox(P("4月1日オープン") & Sdt(P("東京都港区"))), "<wp:positionH relativeFrom=""margin""><wp:align>center</wp:align></wp:positionH>")
        Assert.False(GradeUnlogged("5.2.3", Write(P("a") & Page & shape), Write(P("a") & Page & group)))
    End Sub

    <Fact>
    Public Sub Task5_2_4()
        ' The link's r:id, rIdLink, is the same id that each Write call gives in its hyperlinks
        ' argument.
        Dim link = "<w:p><w:hyperlink r:id=""rIdLink""><w:r><w:t>グラッチェ・イタリア―ノ</w:t></w:r></w:hyperlink></w:p>" & P("grazie-italiano.com")
        Dim answer = Write(link, hyperlinks:={"rIdLink http://grazie-italiano.com/"})
        Assert.True(Grade("5.2.4", Write(link, hyperlinks:={"rIdLink http://grazie-italiano.com/"}), answer))
        ' Plain paragraphs with no hyperlink must fail.
        Assert.False(Grade("5.2.4", Write(P("グラッチェ・イタリア―ノ") & P("grazie-italiano.com")), answer))
    End Sub

    <Fact>
    Public Sub Task5_2_5()
        Dim text = P("美味しいワインを手ごろな値段で楽しんでいただけるレストランです")
        ' The restaurant text and an inline picture both sit inside the anchored text box, text
        ' first.
        Dim done = Anchor(TextBox(text & Drw("<wp:inline>" & Pic("フィットチーネ_bp.jpg") & "</wp:inline>")))
        Assert.True(Grade("5.2.5", Write(done), Write(done)))
        ' The box with the text alone fails.
        Assert.False(Grade("5.2.5", Write(Anchor(TextBox(text))), Write(done)))
        ' The text with no box at all fails without an exception.
        Assert.False(GradeUnlogged("5.2.5", Write(text), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_1()
        ' Alt text for a table lives in tblCaption and tblDescription. Leaving out only the
        ' description fails.
        Dim done = Tbl("<w:tblCaption w:val=""6つの基礎食品群""/><w:tblDescription w:val=""食品の分類""/>", Tc("赤色群"))
        Assert.True(Grade("5.3.1", Write(done), Write(done)))
        Assert.False(Grade("5.3.1", Write(Tbl("<w:tblCaption w:val=""6つの基礎食品群""/>", Tc("赤色群"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_2()
        ' Center justification of the table. The grid is the same in the pass and fail cases.
        Dim done = Tbl("<w:jc w:val=""center""/>", Tc("赤色群"), Grid("2000"))
        Assert.True(Grade("5.3.2", Write(done), Write(done)))
        Assert.False(Grade("5.3.2", Write(Tbl("", Tc("赤色群"), Grid("2000"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_3()
        Dim look = "<w:tblLook w:noHBand=""0"" w:noVBand=""1""/>"
        ' Only the style id differs between pass and fail, GridTable4 against TableGrid. The
        ' tblLook banding flags stay the same.
        Dim done = Tbl("<w:tblStyle w:val=""GridTable4""/>" & look, Tc("主婦、一般事務、技術者"))
        Assert.True(Grade("5.3.3", Write(done), Write(done)))
        Assert.False(Grade("5.3.3", Write(Tbl("<w:tblStyle w:val=""TableGrid""/>" & look, Tc("主婦、一般事務、技術者"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_4()
        Dim text = "標準体重×カロリー値＝一日に必要なカロリー"
        ' Centered, with bold and a size of 24 half-points (12 point) on the paragraph mark,
        ' between 計算式 and 例.
        Dim done = P("計算式") & P(text, Pr("<w:jc w:val=""center""/><w:rPr><w:b/><w:sz w:val=""24""/></w:rPr>")) & P("例")
        Assert.True(Grade("5.3.4", Write(done), Write(done)))
        Assert.False(Grade("5.3.4", Write(P("計算式") & P(text) & P("例")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_4_1()
        Dim figure = Drw("<wp:inline><wp:docPr id=""1"" name=""図表 3""/></wp:inline>")
        ' The caption reads 図表 1 ジャンプの種類. It follows the figure and is built from a text run, a
        ' SEQ 図表 field showing 1, and a text run.
        Dim done = figure & "<w:p><w:r><w:t xml:space=""preserve"">図表 </w:t></w:r><w:fldSimple w:instr="" SEQ 図表 \* ARABIC "">" &
            "<w:r><w:t>1</w:t></w:r></w:fldSimple><w:r><w:t xml:space=""preserve""> ジャンプの種類</w:t></w:r></w:p>"
        Assert.True(Grade("5.4.1", Write(done), Write(done)))
        ' The figure followed by the caption text alone, with no field, must fail.
        Assert.False(Grade("5.4.1", Write(figure & P("ジャンプの種類")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_4_2()
        ' One vertically centered cell, shared by both cases. Only the grid width changes, 1200
        ' against 3000.
        Dim cells = Tc("8.4", "<w:tcPr><w:vAlign w:val=""center""/></w:tcPr>")
        Assert.True(Grade("5.4.2", Write(Tbl("", cells, Grid("1200"))), Write(Tbl("", cells, Grid("1200")))))
        Assert.False(Grade("5.4.2", Write(Tbl("", cells, Grid("3000"))), Write(Tbl("", cells, Grid("1200")))))
    End Sub

    <Fact>
    Public Sub Task5_4_3()
        ' A bibliography Sources root with a {0} slot for String.Format to fill.
        Dim sources = "<b:Sources xmlns:b=""http://schemas.openxmlformats.org/officeDocument/2006/bibliography"">{0}</b:Sources>"
        ' One Book source tagged Yam, with one author and a publisher.
        Dim source = "<b:Source><b:Tag>Yam</b:Tag><b:SourceType>Book</b:SourceType><b:Author><b:Author><b:NameList><b:Person><b:Last>山田</b:Last>" &
            "<b:First>太郎</b:First></b:Person></b:NameList></b:Author></b:Author><b:Publisher>技術出版</b:Publisher></b:Source>"
        Dim answer = Write(P("a"), customXml:=String.Format(sources, source))
        Assert.True(Grade("5.4.3", Write(P("a"), customXml:=String.Format(sources, source)), answer))
        ' An empty Sources root fails against the answer's single source.
        Assert.False(Grade("5.4.3", Write(P("a"), customXml:=String.Format(sources, "")), answer))
    End Sub

    <Fact>
    Public Sub Task5_4_4()
        Dim text = "曲線的なコースを取るもの"
        ' The page-break run comes before the text run in the same paragraph.
        Dim done = "<w:p><w:r><w:br w:type=""page""/></w:r><w:r><w:t>" & text & "</w:t></w:r></w:p>"
        Assert.True(Grade("5.4.4", Write(done), Write(done)))
        Assert.False(Grade("5.4.4", Write(P(text)), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_5_1()
        ' A paragraph style named heading 1, at outline level 0, whose color fills the {0} slot.
        Dim style = "<w:style w:type=""paragraph"" w:styleId=""1""><w:name w:val=""heading 1""/><w:pPr><w:outlineLvl w:val=""0""/></w:pPr>" &
            "<w:rPr><w:color w:val=""{0}""/></w:rPr></w:style>"
        Dim answer = Write(P("a"), styles:=String.Format(style, "2E74B5"))
        Assert.True(Grade("5.5.1", Write(P("a"), styles:=String.Format(style, "2E74B5")), answer))
        ' The same style in black fails, so the heading color is compared.
        Assert.False(Grade("5.5.1", Write(P("a"), styles:=String.Format(style, "000000")), answer))
    End Sub

    <Fact>
    Public Sub Task5_5_2()
        Dim steps = {"茶葉を急須に入れる（１人当たり２ｇ程度）", "お湯を湯呑へそそぎ、お湯を７０度程度まで冷ます"}
        ' Each step becomes one diagram shape, in order. Ns follows the dsp namespace on the root,
        ' which makes no difference in XML.
        Dim layout = "<dsp:drawing xmlns:dsp=""http://schemas.microsoft.com/office/drawing/2008/diagram"" " & Ns & "><dsp:spTree>" &
            String.Concat(steps.Select(Function(s) "<dsp:sp><dsp:txBody><a:p><a:r><a:t>" & s & "</a:t></a:r></a:p></dsp:txBody></dsp:sp>")) & "</dsp:spTree></dsp:drawing>"
        ' An inline diagram drawing whose graphicData has the diagram uri but no content.
        Dim diagram = Drw("<wp:inline><a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/diagram""/></a:graphic></wp:inline>")
        Dim around = {P("おいしい入れ方（煎茶の場合）"), P("お茶に使用する水はお茶の味を左右します。")}
        Dim answer = AddPart(Of DiagramPersistLayoutPart)(Write(around(0) & diagram & around(1)), layout)
        Assert.True(Grade("5.5.2", AddPart(Of DiagramPersistLayoutPart)(Write(around(0) & diagram & around(1)), layout), answer))
        ' The steps as plain paragraphs between the same neighbours, with no diagram, must fail.
        Assert.False(Grade("5.5.2", Write(around(0) & String.Concat(steps.Select(Function(s) P(s))) & around(1)), answer))
        ' A diagram part with no diagram in the body, or a diagram that ends the body, fails without an exception.
        Assert.False(GradeUnlogged("5.5.2", AddPart(Of DiagramPersistLayoutPart)(Write(around(0) & around(1)), layout), answer))
        Assert.False(GradeUnlogged("5.5.2", AddPart(Of DiagramPersistLayoutPart)(Write(around(0) & diagram), layout), answer))
    End Sub

    <Fact>
    Public Sub Task5_5_3()
        ' A single paragraph numbered through numId 1.
        Dim answer = Write(P("1月～４月", NumPr()), numbering:=Numbering)
        Assert.True(Grade("5.5.3", Write(P("1月～４月", NumPr()), numbering:=Numbering), answer))
        ' The same paragraph left unnumbered fails.
        Assert.False(Grade("5.5.3", Write(P("1月～４月"), numbering:=Numbering), answer))
    End Sub

    <Fact>
    Public Sub Task5_5_4()
        ' The table must come directly after this heading and before お茶の効能.
        Dim heading = P("参考：都道府県別の摘採面積・生葉収穫量・荒茶生産量（上位12位まで）")
        Dim done = heading & Tbl("", Tc("静岡県")) & P("お茶の効能")
        Assert.True(Grade("5.5.4", Write(done), Write(done)))
        Assert.False(Grade("5.5.4", Write(heading & P("お茶の効能")), Write(done)))
        ' The table and what follows it, without the heading, fails without an exception.
        Assert.False(GradeUnlogged("5.5.4", Write(Tbl("", Tc("静岡県")) & P("お茶の効能")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_5_6()
        ' 静岡県 takes paragraph style 3 between its two neighbours. The fail case leaves it
        ' unstyled.
        Dim done = P("産地") & P("静岡県", Pr("<w:pStyle w:val=""3""/>")) & P("鹿児島県")
        Assert.True(Grade("5.5.6", Write(done), Write(done)))
        Assert.False(Grade("5.5.6", Write(P("産地") & P("静岡県") & P("鹿児島県")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_5_7()
        ' WithBackground edits the file in place and returns its path, so it can wrap Write
        ' directly.
        Dim answer = WithBackground(Write(P("a")))
        Assert.True(Grade("5.5.7", WithBackground(Write(P("a"))), answer))
        Assert.False(Grade("5.5.7", Write(P("a")), answer))
    End Sub

    ''' <summary>Gives the document the page colour of a w:background.</summary>
    Private Function WithBackground(path As String) As String
        Using document = WordprocessingDocument.Open(path, True)
            ' The background element is built from its outer XML, with Ns supplying the w prefix.
            ' PrependChild puts it first in w:document, before w:body, as the schema's order
            ' requires.
            document.MainDocumentPart.Document.PrependChild(New DocumentFormat.OpenXml.Wordprocessing.DocumentBackground(
                "<w:background " & Ns & " w:color=""FFF2CC""/>"))
            ' Saving writes the changed DOM back into the part before the Using block closes the
            ' package.
            document.MainDocumentPart.Document.Save()
        End Using
        Return path
    End Function

    <Fact>
    Public Sub Task5_6_1()
        ' The {0} slot names the theme, its color scheme and its font scheme alike.
        Dim theme = "<a:theme " & Ns & " name=""{0}""><a:themeElements><a:clrScheme name=""{0}""/><a:fontScheme name=""{0}""/></a:themeElements></a:theme>"
        Dim answer = AddPart(Of ThemePart)(Write(P("a")), String.Format(theme, "イオン"))
        Assert.True(Grade("5.6.1", AddPart(Of ThemePart)(Write(P("a")), String.Format(theme, "イオン")), answer))
        ' A theme named Office in every slot fails.
        Assert.False(Grade("5.6.1", AddPart(Of ThemePart)(Write(P("a")), String.Format(theme, "Office")), answer))
    End Sub

    <Fact>
    Public Sub Task5_6_2()
        Dim texts = {"5F　PC", "メール・ビジネス文書", "MS Office（基礎）", "MS Office（応用）"}
        ' Four paragraphs, all numbered through NumPr.
        Dim answer = Write(String.Concat(texts.Select(Function(t) P(t, NumPr()))), numbering:=Numbering)
        Assert.True(Grade("5.6.2", Write(String.Concat(texts.Select(Function(t) P(t, NumPr()))), numbering:=Numbering), answer))
        ' The same four paragraphs left unnumbered fail.
        Assert.False(Grade("5.6.2", Write(String.Concat(texts.Select(Function(t) P(t))), numbering:=Numbering), answer))
        ' Leaving out the first item fails without an exception.
        Assert.False(GradeUnlogged("5.6.2", Write(String.Concat(texts.Skip(1).Select(Function(t) P(t, NumPr()))), numbering:=Numbering), answer))
    End Sub

    <Fact>
    Public Sub Task5_6_3()
        Dim text = "申し込み確認書、筆記用具、事前アンケート用紙"
        ' The full text as a plain paragraph passes. The same text inside a table cell fails, and
        ' so does a shorter text.
        Assert.True(Grade("5.6.3", Write(P(text)), Write(P(text))))
        Assert.False(Grade("5.6.3", Write(Tbl("", Tc(text))), Write(P(text))))
        Assert.False(GradeUnlogged("5.6.3", Write(P("申し込み確認書")), Write(P(text))))
    End Sub

    <Fact>
    Public Sub Task5_6_4()
        ' All four sides get the same attributes, in the order top, left, bottom, right, measured
        ' from the page edge.
        Dim borders = Function(edge As String) P("a") & "<w:sectPr><w:pgBorders w:offsetFrom=""page"">" &
            String.Concat({"top", "left", "bottom", "right"}.Select(Function(side) "<w:" & side & " " & edge & "/>")) & "</w:pgBorders></w:sectPr>"
        ' A double line of 4 eighths of a point, 24 points from the page edge, with a shadow.
        Dim done = borders("w:val=""double"" w:sz=""4"" w:space=""24"" w:shadow=""1""")
        Assert.True(Grade("5.6.4", Write(done), Write(done)))
        ' A sectPr with no borders at all must fail.
        Assert.False(Grade("5.6.4", Write(P("a") & "<w:sectPr/>"), Write(done)))
        ' Box where the answer has Shadow: the same double line without w:shadow.
        Assert.False(Grade("5.6.4", Write(borders("w:val=""double"" w:sz=""4"" w:space=""24""")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_6_5()
        ' Only the text differs, so the check compares the paragraph text itself.
        Assert.True(Grade("5.6.5", Write(P("研修のご案内")), Write(P("研修のご案内"))))
        Assert.False(Grade("5.6.5", Write(P("セミナーのご案内")), Write(P("研修のご案内"))))
    End Sub

    <Fact>
    Public Sub Task5_7_1()
        ' One entry: a bold run in a hyperlink to _Toc1, between 目次 and 本文.
        Dim done = P("目次") & "<w:p><w:hyperlink w:anchor=""_Toc1""><w:r><w:rPr><w:b/></w:rPr><w:t>医食同源</w:t></w:r></w:hyperlink></w:p>" & P("本文")
        Assert.True(Grade("5.7.1", Write(done), Write(done)))
        ' 目次 and 本文 with no entry between them must fail.
        Assert.False(Grade("5.7.1", Write(P("目次") & P("本文")), Write(done)))
        ' The last entry may end the body.
        Assert.True(Grade("5.7.1", Write(done.Replace(P("本文"), "")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_7_2()
        ' A text box whose run is dark red (C00000), with a 3-point shadow and the red outline.
        Dim done = Anchor(TextBox("<w:p><w:r>" & Effects("38100", "<w:color w:val=""C00000""/>") & "<w:t>医食同源について</w:t></w:r></w:p>"))
        Assert.True(Grade("5.7.2", Write(done), Write(done)))
        ' The same text as a plain paragraph, outside any box, must fail.
        Assert.False(Grade("5.7.2", Write(P("医食同源について")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_7_3()
        ' The picture is aligned right on the margin, 0 EMU below its paragraph, with rectangle
        ' geometry.
        Dim picture = Drw("<wp:anchor><wp:positionH relativeFrom=""margin""><wp:align>right</wp:align></wp:positionH><wp:positionV relativeFrom=""paragraph"">" &
            "<wp:posOffset>0</wp:posOffset></wp:positionV>" & Pic("img_namuru.jpg", spPr:="<pic:spPr><a:prstGeom prst=""rect""/></pic:spPr>") & "</wp:anchor>")
        ' Both neighbours are declared in one Dim.
        Dim second = P("「医食同源」という言葉をご存知ですか？"), third = P("五味五色の効能と代表的な食べ物")
        Assert.True(Grade("5.7.3", Write(second & picture & third), Write(second & picture & third)))
        ' The picture placed before the second paragraph instead of after it fails.
        Assert.False(Grade("5.7.3", Write(picture & second & third), Write(second & picture & third)))
    End Sub

    <Fact>
    Public Sub Task5_7_4()
        ' titlePg in the final section gives that section a different first page.
        Assert.True(Grade("5.7.4", Write(P("a") & "<w:sectPr><w:titlePg/></w:sectPr>"), Write(P("a") & "<w:sectPr><w:titlePg/></w:sectPr>")))
        Assert.False(Grade("5.7.4", Write(P("a") & "<w:sectPr/>"), Write(P("a") & "<w:sectPr><w:titlePg/></w:sectPr>")))
    End Sub

End Class

''' <summary>Tasks 5.x that read the user's files or Word's registry values.</summary>
<Collection("UserSettings")>
Public Class Project5UserSettingsTests

    ''' <summary>An entry of the user's dictionary: two zero bytes, the length, a zero byte and the UTF-16 text.</summary>
    Private Function Entry(word As String) As Byte()
        ' CByte(word.Length) counts UTF-16 code units and throws OverflowException past 255. For
        ' "pg", the entry is 0, 0, 2, 0 followed by four bytes of text.
        Return New Byte() {0, 0, CByte(word.Length), 0}.Concat(Text.Encoding.Unicode.GetBytes(word)).ToArray()
    End Function

    <Fact>
    Public Sub Task5_1_4()
        ' This test and Task5_5_5 change per-user state: a file here and a registry value there.
        ' The UserSettings collection keeps xUnit from running them in parallel with each other.
        Dim acl As New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Office", "MSO1033.acl"))
        ' The file's bytes are kept if it exists, so the Finally block can put them back.
        Dim saved = If(acl.Exists, File.ReadAllBytes(acl.FullName), Nothing)
        Try
            ' Create does nothing when the folder already exists.
            acl.Directory.Create()
            ' The file holds two entries, pg and プログラム, back to back.
            File.WriteAllBytes(acl.FullName, Entry("pg").Concat(Entry("プログラム")).ToArray())
            Assert.True(Grade("5.1.4", Write(P("a")), Write(P("a"))))
            ' The documents stay the same while the file changes to pc and パソコン, and the grade
            ' turns false. So the result comes from the file, not from the documents.
            File.WriteAllBytes(acl.FullName, Entry("pc").Concat(Entry("パソコン")).ToArray())
            Assert.False(Grade("5.1.4", Write(P("a")), Write(P("a"))))
        Finally
            ' The file is removed if none existed before the test; otherwise its earlier bytes are
            ' restored.
            If saved Is Nothing Then acl.Delete() Else File.WriteAllBytes(acl.FullName, saved)
        End Try
    End Sub

    <Fact>
    Public Sub Task5_5_5()
        Dim table = "<w:tbl><w:tr><w:tc>" & P("日本国内で日常的に一番親しまれているお茶の種類です。") & "</w:tc></w:tr></w:tbl>"
        ' CreateSubKey opens the key for writing, creating it if it is missing.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Word\Options")
            ' The earlier value, or Nothing when none is set.
            Dim saved = key.GetValue("ShowHiddenText")
            Try
                ' The integer 1 is stored as a DWORD value.
                key.SetValue("ShowHiddenText", 1)
                Assert.True(Grade("5.5.5", Write(table), Write(table)))
                ' The text outside a table fails without an exception, while the setting is still
                ' 1.
                Assert.False(GradeUnlogged("5.5.5", Write(P("日本国内で日常的に一番親しまれているお茶の種類です。")), Write(table)))
                key.DeleteValue("ShowHiddenText")
                ' With the value deleted, the same table fails, so 5.5.5 depends on this setting
                ' as well as on the documents.
                Assert.False(Grade("5.5.5", Write(table), Write(table)))
            Finally
                ' An earlier value is written back only when one existed.
                If saved IsNot Nothing Then key.SetValue("ShowHiddenText", saved)
            End Try
        End Using
    End Sub

End Class
