Imports DocumentFormat.OpenXml.Packaging
''' <summary>
''' Tasks 4.x through the example: the done work passes against the model answer, the work
''' before the task (or with a wrong setting that the class checks) fails.
''' </summary>
Public Class Project4Tests

    ''' <summary>
    ''' Namespace of the Word 2010 shape schema. TextBox passes it as the graphicData uri, so every
    ''' text box built by this class is marked as a wordprocessing shape rather than as a picture or
    ''' diagram.
    ''' </summary>
    Private Const Wps As String = "http://schemas.microsoft.com/office/word/2010/wordprocessingShape"
    ''' <summary>
    ''' DrawingML diagram namespace. It serves as the graphicData uri of the SmartArt field and as
    ''' the xmlns of the style definition in test 4.2.2, so both refer to the same schema.
    ''' </summary>
    Private Const Dgm As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
    ''' <summary>
    ''' Run fonts that put the same Gothic face in the ascii, eastAsia and hAnsi slots. Test 4.7.2
    ''' places it in the paragraph-mark and run properties alike, and passes the empty string for
    ''' the range left unformatted.
    ''' </summary>
    Private Const Gothic As String = "<w:rFonts w:ascii=""ＭＳ Ｐゴシック"" w:eastAsia=""ＭＳ Ｐゴシック"" w:hAnsi=""ＭＳ Ｐゴシック""/>"
    ''' <summary>
    ''' One decimal abstract definition shared by two list instances, numId 1 and numId 2. Both
    ''' point at abstractNumId 0, so they look alike but count separately. That is how test 4.2.1
    ''' can tell a list that continues from one that starts again at 1.
    ''' </summary>
    Private Const Numbering As String = "<w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0""><w:start w:val=""1""/><w:numFmt w:val=""decimal""/>" &
        "<w:lvlText w:val=""%1.""/><w:pPr><w:ind w:left=""420"" w:hanging=""420""/></w:pPr></w:lvl></w:abstractNum>" &
        "<w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num><w:num w:numId=""2""><w:abstractNumId w:val=""0""/></w:num>"

    ''' <summary>A one-row table whose cells hold the texts, after the table properties.</summary>
    Private Function Tbl(properties As String, ParamArray cells As String()) As String
        ' Each text becomes its own cell in the single row, with its paragraph built by P. With an
        ' empty properties string the table has no tblPr at all, and many tests use that as the
        ' plain table.
        Return "<w:tbl>" & properties & "<w:tr>" & String.Concat(cells.Select(Function(c) "<w:tc>" & P(c) & "</w:tc>")) & "</w:tr></w:tbl>"
    End Function

    ''' <summary>A run holding a drawing.</summary>
    Private Function Dr(inner As String) As String
        ' Anchored shapes and the inline SmartArt both pass through this run, so every drawing
        ' here sits in w:r/w:drawing, as in a document Word saves.
        Return "<w:r><w:drawing>" & inner & "</w:drawing></w:r>"
    End Function

    ''' <summary>A floating drawing of the name (docPr is left out where name is Nothing).</summary>
    Private Function Anchor(inner As String, Optional name As String = Nothing) As String
        ' behindDoc is fixed at 0, which keeps the shape in front of the text. The docPr follows
        ' the inner content, and a Nothing name leaves it out, as in the 4.2.4 and 4.7.3 text
        ' boxes.
        Return Dr("<wp:anchor behindDoc=""0"">" & inner & If(name Is Nothing, "", "<wp:docPr id=""1"" name=""" & name & """/>") & "</wp:anchor>")
    End Function

    Private Function Pos(horizontal As String, vertical As String) As String
        ' Horizontal positions are always relative to the margin and vertical ones to the
        ' paragraph. Callers choose only the inner element: an align or a posOffset.
        Return "<wp:positionH relativeFrom=""margin"">" & horizontal & "</wp:positionH><wp:positionV relativeFrom=""paragraph"">" & vertical & "</wp:positionV>"
    End Function

    Private Function Graphic(uri As String, inner As String) As String
        ' Wraps any shape body in a:graphic/a:graphicData with the given uri. An empty inner
        ' string gives an empty graphicData, as the SmartArt field uses.
        Return "<a:graphic><a:graphicData uri=""" & uri & """>" & inner & "</a:graphicData></a:graphic>"
    End Function

    ''' <summary>A text box shape holding the paragraphs.</summary>
    Private Function TextBox(paragraphs As String, Optional shape As String = "") As String
        ' The optional shape markup goes before wps:txbx. This lets 4.4.3 pass cNvSpPr and spPr
        ' while the other callers leave the shape with no properties.
        Return Graphic(Wps, "<wps:wsp>" & shape & "<wps:txbx><w:txbxContent>" & paragraphs & "</w:txbxContent></wps:txbx></wps:wsp>")
    End Function

    ''' <summary>A SmartArt in line with the text.</summary>
    Private ReadOnly SmartArt As String = Dr("<wp:inline><wp:extent cx=""5486400"" cy=""3200400""/>" & Graphic(Dgm, "") & "</wp:inline>")

    ''' <summary>A diagram drawing part whose shapes hold the texts.</summary>
    Private Function Layout(ParamArray texts As String()) As String
        ' Ns is spliced in as given, next to the dsp namespace. Each text becomes one shape with
        ' one paragraph and one run, in order. So Layout("資産", "負債", "") still gives three shapes,
        ' the last with an empty a:t, while Layout("簿記", "仕訳") gives only two.
        Return "<dsp:drawing " & Ns & " xmlns:dsp=""http://schemas.microsoft.com/office/drawing/2008/diagram""><dsp:spTree>" &
            String.Concat(texts.Select(Function(t) "<dsp:sp><dsp:txBody><a:p><a:r><a:t>" & t & "</a:t></a:r></a:p></dsp:txBody></dsp:sp>")) & "</dsp:spTree></dsp:drawing>"
    End Function

    ''' <summary>Writes xml as the main document part of the .docx and gives its path.</summary>
    Private Function PutMain(path As String, xml As String) As String
        ' The package at path must already exist; it is opened for editing, so the change is saved
        ' back into that same file.
        Using document = WordprocessingDocument.Open(path, True)
            ' FileMode.Create truncates the main part, so xml must carry the whole document,
            ' w:document and its namespaces included. The writer's Using ends before the
            ' document's, so the text is flushed into the part before the package is saved and
            ' closed.
            Using writer As New StreamWriter(document.MainDocumentPart.GetStream(FileMode.Create))
                writer.Write(xml)
            End Using
        End Using
        ' Handing back the path it was given lets the call nest inside Grade, as the 4.4.4 page
        ' lambda does with the file from Write("").
        Return path
    End Function

    <Fact>
    Public Sub Verifier4_1_1_TargetAndNeighboursHaveParagraphProperties()
        Const Target = "木漆、絵漆、砥の粉、地の粉、金粉などの材料と、"
        ' The answer indents the target's first line by firstLineChars 100, in hundredths of a
        ' character, so by one character. The undone work is the same three paragraphs with no pPr
        ' on the target.
        Dim done = Write(P("a") & P(Target, "<w:pPr><w:ind w:firstLineChars=""100""/></w:pPr>") & P("b"))
        ' Each test follows this pattern. The done work graded against itself must pass. Then work
        ' that differs only in the task's setting, graded against that same answer, must fail.
        Assert.True(Grade("4.1.1", done, done))
        Assert.False(Grade("4.1.1", Write(P("a") & P(Target) & P("b")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_1_2_LineSpacingAroundTheTarget()
        Const Target = "金継ぎとは、割れたり、欠けたりした陶磁器を漆で接着し、"
        ' With lineRule auto, w:line counts 240ths of a line, so 360 is 1.5 lines. Paragraphs a
        ' and b are the same in the pass and fail cases, so only the target's spacing decides.
        Dim done = Write(P("a") & P(Target, "<w:pPr><w:spacing w:line=""360"" w:lineRule=""auto""/></w:pPr>") & P("b"))
        Assert.True(Grade("4.1.2", done, done))
        Assert.False(Grade("4.1.2", Write(P("a") & P(Target) & P("b")), done))
        ' Without the target paragraph the check fails.
        Assert.False(GradeUnlogged("4.1.2", Write(P("a") & P("b")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_1_3_SectionBreakBeforeTheTargetAndItsMargins()
        ' The final section is continuous, with 720-twip margins on all four sides. At 1440 twips
        ' per inch that is half an inch. The header and footer distances come along unchanged.
        Const Last = "<w:sectPr w:rsidR=""02"" w:rsidSect=""02""><w:type w:val=""continuous""/><w:pgMar w:top=""720"" w:right=""720"" w:bottom=""720"" w:left=""720"" w:header=""851"" w:footer=""992""/></w:sectPr>"
        ' The break before the target is a sectPr inside the first paragraph's pPr, which ends a
        ' section at paragraph a. The undone work keeps the body's final sectPr but drops this
        ' one.
        Dim done = Write(P("a", "<w:pPr><w:sectPr w:rsidR=""01"" w:rsidSect=""01""/></w:pPr>") & P("接着する") & Last)
        Assert.True(Grade("4.1.3", done, done))
        Assert.False(Grade("4.1.3", Write(P("a") & P("接着する") & Last), done))
        ' Section properties as other editors write them, with no rsid attributes.
        Assert.True(Grade("4.1.3", Write(P("a", "<w:pPr><w:sectPr/></w:pPr>") & P("接着する") & Last.Replace(" w:rsidR=""02"" w:rsidSect=""02""", "")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_1_4_NoteAfterTheTableWithIndentAndItalic()
        Const Note = "※サンドペーパーは、粒度（番手）の数字が小さいほど目が粗く、"
        ' The note hangs by 210 twips and by hangingChars 100 (one character). The i inside the
        ' pPr's rPr italicises the paragraph mark. It follows the table directly, with 詳細な工程 after
        ' it, in both the pass and fail cases.
        Dim done = Write(Tbl("", "a") & P(Note, "<w:pPr><w:ind w:left=""210"" w:hangingChars=""100"" w:hanging=""210""/><w:rPr><w:i/></w:rPr></w:pPr>") & P("詳細な工程"))
        Assert.True(Grade("4.1.4", done, done))
        Assert.False(Grade("4.1.4", Write(Tbl("", "a") & P(Note) & P("詳細な工程")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_1_5_PictureWrapsSquareLeftOfTheHistoryHeading()
        ' The lambda varies only the wrap element. The heading text and the picture's anchor share
        ' one paragraph. The picture is aligned left in its column and sits 400000 EMU below the
        ' paragraph, about 1.1 cm at 360000 EMU per cm.
        Dim picture = Function(wrap As String) Write("<w:p><w:r><w:t>金継ぎの歴史</w:t></w:r>" & Anchor("<wp:positionH relativeFrom=""column""><wp:align>left</wp:align></wp:positionH>" &
            "<wp:positionV relativeFrom=""paragraph""><wp:posOffset>400000</wp:posOffset></wp:positionV>" & wrap, "金継ぎ後の皿.jpg") & "</w:p>")
        Dim done = picture("<wp:wrapSquare wrapText=""bothSides""/>")
        Assert.True(Grade("4.1.5", done, done))
        ' Top-and-bottom wrapping, with every other part equal, must fail, so the wrap type alone
        ' decides this case.
        Assert.False(Grade("4.1.5", picture("<wp:wrapTopAndBottom/>"), done))
        ' Without the picture the check fails.
        Assert.False(GradeUnlogged("4.1.5", Write(P("金継ぎの歴史")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_1_6_TableWidth()
        ' A pct width counts fiftieths of a percent, so 5000 is the full width. The undone table
        ' has an auto width of 0.
        Dim done = Write(Tbl("<w:tblPr><w:tblW w:w=""5000"" w:type=""pct""/></w:tblPr>", "a"))
        Assert.True(Grade("4.1.6", done, done))
        Assert.False(Grade("4.1.6", Write(Tbl("<w:tblPr><w:tblW w:w=""0"" w:type=""auto""/></w:tblPr>", "a")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_2_1_SuppliesStartAListOfTheirOwn()
        ' Builds a level-0 numPr for the numId given as a string, inside a complete pPr.
        Dim num = Function(id As String) "<w:pPr><w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""" & id & """/></w:numPr></w:pPr>"
        ' The 輪針 paragraph holds a w:tab between its two parts, as Word writes it.
        Dim list = Function(ring As String, numId As String) Write(P("輪針</w:t></w:r><w:r><w:tab/><w:t>9号（40cm）（えりのゴム編みに使用）", num(ring)) &
            String.Concat({"とじ針、まち針", "はさみ、メジャー", "ほつれ止め", "段数リング"}.Select(Function(t, i) P(t, num(If(i < 2, "1", numId))))), numbering:=Numbering)
        Dim done = list("1", "2")
        Assert.True(Grade("4.2.1", done, done))
        ' With every paragraph on numId 1, ほつれ止め and 段数リング stay inside the first list and must
        ' fail.
        Assert.False(Grade("4.2.1", list("1", "1"), done))
        ' Here 輪針 is on numId 2, so the last two items share its instance and continue its count
        ' instead of starting at 1. That must fail too.
        Assert.False(Grade("4.2.1", list("2", "2"), done))
        ' An item left unnumbered fails; a paragraph of the list above left unnumbered is no list that the items continue.
        Assert.False(GradeUnlogged("4.2.1", Write(P("はさみ、メジャー", num("1")) & P("ほつれ止め") & P("段数リング", num("2")), numbering:=Numbering), done))
        ' Both items use numId 2 and no paragraph before them does, so they count from 1.
        Assert.True(Grade("4.2.1", Write(P("はさみ、メジャー") & P("ほつれ止め", num("2")) & P("段数リング", num("2")), numbering:=Numbering), done))
    End Sub

    <Fact>
    Public Sub Verifier4_2_2_SmartArtStyle()
        ' The style definition given with DiagramStylePart differs between pass and fail only in
        ' the quick style at the end of its uniqueId: 3d2 for the answer and simple1 for the
        ' undone work.
        Dim smart = Function(style As String) AddPart(Of DiagramStylePart)(Write(P("a") & "<w:p>" & SmartArt & "</w:p>"),
            "<dgm:styleDef xmlns:dgm=""" & Dgm & """ uniqueId=""urn:microsoft.com/office/officeart/2005/8/quickstyle/" & style & """/>")
        Dim done = smart("3d2")
        Assert.True(Grade("4.2.2", done, done))
        Assert.False(Grade("4.2.2", smart("simple1"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_2_3_PictureWrapAndAlignment()
        ' The picture is anchored with square wrapping, aligned to the top of its paragraph, and
        ' named セーター_bp.png. The lambda varies only the horizontal element, and the heading
        ' paragraph follows the picture's paragraph.
        Dim picture = Function(horizontal As String) Write("<w:p>" & Anchor(Pos(horizontal, "<wp:align>top</wp:align>") & "<wp:wrapSquare wrapText=""bothSides""/>", "セーター_bp.png") & "</w:p>" & P("セーターの編み方"))
        Dim done = picture("<wp:align>right</wp:align>")
        Assert.True(Grade("4.2.3", done, done))
        ' A posOffset of 0 from the margin, in place of right alignment, must fail.
        Assert.False(Grade("4.2.3", picture("<wp:posOffset>0</wp:posOffset>"), done))
        ' A picture left in line with the text has no anchor and fails.
        Assert.False(GradeUnlogged("4.2.3", Write("<w:p>" & Dr("<wp:inline><wp:docPr id=""1"" name=""セーター_bp.png""/></wp:inline>") & "</w:p>" & P("セーターの編み方")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_2_4_TextBoxWrapsTopAndBottom()
        ' The box is centered on the margin and placed offset EMU below its paragraph. The wrap
        ' element comes before the text box graphic, and the anchor has no docPr name.
        Dim box = Function(wrap As String, offset As String) Write("<w:p>" & Anchor(Pos("<wp:align>center</wp:align>", "<wp:posOffset>" & offset & "</wp:posOffset>") & wrap &
            TextBox(P("編み始める前に自分のゲージを編んでみて、作品のゲージと照らし合わせましょう。"))) & "</w:p>")
        ' The answer sits 108000 EMU down, 0.3 cm at 360000 EMU per cm. Work at 110000 passes
        ' against it, so 4.2.4 accepts an offset near the answer's, not only an equal one.
        Dim answer = box("<wp:wrapTopAndBottom/>", "108000")
        Assert.True(Grade("4.2.4", box("<wp:wrapTopAndBottom/>", "110000"), answer))
        ' Square wrapping at the same offset fails, so the wrap type is checked as well as the
        ' offset.
        Assert.False(Grade("4.2.4", box("<wp:wrapSquare wrapText=""bothSides""/>", "110000"), answer))
        ' About 3 cm below the paragraph: seven digits, outside the band.
        Assert.False(Grade("4.2.4", box("<wp:wrapTopAndBottom/>", "1100000"), answer))
        ' Placed by a vertical alignment, with no offset: fails.
        Assert.False(GradeUnlogged("4.2.4", Write("<w:p>" & Anchor(Pos("<wp:align>center</wp:align>", "<wp:align>top</wp:align>") & "<wp:wrapTopAndBottom/>" &
            TextBox(P("編み始める前に自分のゲージを編んでみて、作品のゲージと照らし合わせましょう。"))) & "</w:p>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_5_LeadInRightAfterTheTitle()
        Const Lead = "一本の編み糸から時間をかけて作り上げる手編みのセーターは市販のものにない上質な温もりがあります。お好きな色の編み糸を選んで、世界でひとつだけのオリジナルセーターを編んでみませんか。"
        Dim done = Write(P("手編みセーターの作り方") & P(Lead) & P("準備するもの"))
        Assert.True(Grade("4.2.5", done, done))
        Assert.False(Grade("4.2.5", Write(P("手編みセーターの作り方") & P("準備するもの") & P(Lead)), done))
    End Sub

    <Fact>
    Public Sub Verifier4_3_1_SmartArtBetweenTheHeadings()
        ' The SmartArt paragraph sits between the heading above and the body text below, and both
        ' neighbours are in every case that uses it.
        Dim body = P("フランスの格付け") & "<w:p>" & SmartArt & "</w:p>" & P("フランスは世界有数のワインの生産地です。")
        ' The layout part names the diagram's shapes AOC and VDQS, which the body's empty
        ' graphicData cannot supply.
        Dim done = AddPart(Of DiagramPersistLayoutPart)(Write(body), Layout("AOC", "VDQS"))
        Assert.True(Grade("4.3.1", done, done))
        ' Both paragraphs remain but there is no diagram paragraph and no layout part, and this
        ' must fail.
        Assert.False(Grade("4.3.1", Write(P("フランスの格付け") & P("フランスは世界有数のワインの生産地です。")), done))
        ' Without the heading above it the diagram is not found, and the check fails.
        Assert.False(GradeUnlogged("4.3.1", AddPart(Of DiagramPersistLayoutPart)(Write("<w:p>" & SmartArt & "</w:p>" & P("フランスは世界有数のワインの生産地です。")), Layout("AOC", "VDQS")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_3_2_CalendarTableAfterTheParagraph()
        Const Text = "毎年11月の第3木曜日がボジョレーヌーボーの解禁日と決められています。"
        ' A table style with styleId 2 and the name カレンダー 2. The table refers to it only by the id
        ' 2, so the name is reached through the styles given to Write.
        Dim styles = "<w:style w:type=""table"" w:styleId=""2""><w:name w:val=""カレンダー 2""/></w:style>"
        ' The table follows the target paragraph directly. An empty paragraph and a bare sectPr
        ' close the body, and the fail case keeps both but drops the table.
        Dim done = Write(P(Text) & Tbl("<w:tblPr><w:tblStyle w:val=""2""/></w:tblPr>", "11月") & P("") & "<w:sectPr/>", styles:=styles)
        Assert.True(Grade("4.3.2", done, done))
        Assert.False(Grade("4.3.2", Write(P(Text) & P("") & "<w:sectPr/>", styles:=styles), done))
    End Sub

    <Fact>
    Public Sub Verifier4_3_3_TableTexts()
        ' Two cells in one row. Emptying only the second cell fails, so the check compares more
        ' than the first cell's text.
        Dim done = Write(Tbl("", "ソーヴィニヨン・ブラン種", "白"))
        Assert.True(Grade("4.3.3", done, done))
        Assert.False(Grade("4.3.3", Write(Tbl("", "ソーヴィニヨン・ブラン種", "")), done))
        ' Without the table the check fails.
        Assert.False(GradeUnlogged("4.3.3", Write(P("ソーヴィニヨン・ブラン種")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_3_4_PageBreakBeforeTheHeading()
        ' The page break is a br of type page in its own run, before the heading's text run in the
        ' same paragraph. Moving the break after the text fails, so run order within the paragraph
        ' counts.
        Dim done = Write("<w:p><w:r><w:br w:type=""page""/></w:r><w:r><w:t>ワインの保存</w:t></w:r></w:p>")
        Assert.True(Grade("4.3.4", done, done))
        Assert.False(Grade("4.3.4", Write("<w:p><w:r><w:t>ワインの保存</w:t></w:r><w:r><w:br w:type=""page""/></w:r></w:p>"), done))
        ' Without the heading the check fails.
        Assert.False(GradeUnlogged("4.3.4", Write(P("ワイン")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_4_1_RowHeightAndColumnWidth()
        ' The grid's single 3000-twip column is the same in the pass and fail cases. Only the row
        ' height is added or left out: 567 twips is 1 cm at 567 twips per cm.
        Dim table = Function(height As String) Write("<w:tbl><w:tblGrid><w:gridCol w:w=""3000""/></w:tblGrid><w:tr>" & height & "<w:tc>" & P("世界遺産の種類") & "</w:tc></w:tr></w:tbl>")
        Dim done = table("<w:trPr><w:trHeight w:val=""567""/></w:trPr>")
        Assert.True(Grade("4.4.1", done, done))
        Assert.False(Grade("4.4.1", table(""), done))
        ' The heading text alone, with no table, fails.
        Assert.False(GradeUnlogged("4.4.1", Write(P("世界遺産の種類")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_4_2_HeaderRowRepeats()
        ' The first row's trPr is the only part that varies. A second row follows, so the first
        ' row is a header over other content.
        Dim table = Function(header As String) Write("<w:tbl><w:tr>" & header & "<w:tc>" & P("日本の文化遺産") & "</w:tc></w:tr><w:tr><w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>")
        Dim done = table("<w:trPr><w:tblHeader/></w:trPr>")
        Assert.True(Grade("4.4.2", done, done))
        Assert.False(Grade("4.4.2", table(""), done))
        Assert.False(GradeUnlogged("4.4.2", Write(P("日本の文化遺産")), done))
        ' The header row that must not break across pages.
        Dim kept = table("<w:trPr><w:cantSplit/><w:tblHeader/></w:trPr>")
        Assert.True(Grade("4.4.2", kept, kept))
        Assert.False(Grade("4.4.2", done, kept))
    End Sub

    <Fact>
    Public Sub Verifier4_4_3_TextBoxAfterTheTable()
        ' Properties of a rectangular text box with a black 6350 EMU outline, which is half a
        ' point at 12700 EMU per point.
        Dim shape = "<wps:cNvSpPr txBox=""1""/><wps:spPr><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom><a:ln w=""6350""><a:solidFill><a:srgbClr val=""000000""/></a:solidFill></a:ln></wps:spPr>"
        ' A single line of size 4 in eighths of a point (half a point), spaced 1 point from the
        ' text, with automatic color.
        Dim border = "w:val=""single"" w:sz=""4"" w:space=""1"" w:color=""auto"""
        ' The box's paragraph has a top and bottom border and italic on its paragraph mark. Each
        ' of these is removed in turn below, and each removal must fail.
        Dim text = P("世界遺産を守ろう", "<w:pPr><w:pBdr><w:top " & border & "/><w:bottom " & border & "/></w:pBdr><w:rPr><w:i/></w:rPr></w:pPr>")
        ' The anchor sits in mc:AlternateContent/mc:Choice requiring wps, the way Word saves
        ' shapes. It is placed 225000 EMU across from the margin and 1770380 EMU down from the
        ' paragraph, and it has no docPr.
        Dim box = "<w:p><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:anchor behindDoc=""0"">" & Pos("<wp:posOffset>225000</wp:posOffset>", "<wp:posOffset>1770380</wp:posOffset>") &
            TextBox(text, shape) & "</wp:anchor></w:drawing></mc:Choice></mc:AlternateContent></w:r></w:p>"
        Dim done = Write(Tbl("", "日本の文化遺産") & box)
        Assert.True(Grade("4.4.3", done, done))
        ' The table followed only by an empty paragraph, with no text box, must fail.
        Assert.False(Grade("4.4.3", Write(Tbl("", "日本の文化遺産") & P("")), done))
        ' Offsets far from the answer's, in the same frames and without alignments.
        Assert.False(Grade("4.4.3", Write(Tbl("", "日本の文化遺産") & box.Replace(">225000<", ">900000<")), done))
        Assert.False(Grade("4.4.3", Write(Tbl("", "日本の文化遺産") & box.Replace(">1770380<", ">900000<")), done))
        ' The shape without fill, against the default fill.
        Dim noFill = Write(Tbl("", "日本の文化遺産") & box.Replace("</a:prstGeom>", "</a:prstGeom><a:noFill/>"))
        Assert.True(Grade("4.4.3", noFill, noFill))
        Assert.False(Grade("4.4.3", done, noFill))
        ' The text without its borders, or without the paragraph mark's formatting.
        Assert.False(GradeUnlogged("4.4.3", Write(Tbl("", "日本の文化遺産") & box.Replace("<w:pBdr><w:top " & border & "/><w:bottom " & border & "/></w:pBdr>", "")), done))
        Assert.False(GradeUnlogged("4.4.3", Write(Tbl("", "日本の文化遺産") & box.Replace("<w:rPr><w:i/></w:rPr>", "")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_4_4_PageColor()
        ' PutMain replaces the whole main part of a file from Write(""), so w:background can come
        ' before w:body. The fallback color, theme color and tint are all set, and only the tint
        ' varies.
        Dim page = Function(tint As String) PutMain(Write(""), "<w:document " & Ns & "><w:background w:color=""FFD966"" w:themeColor=""accent4"" w:themeTint=""" & tint & """/><w:body>" & P("a") & "</w:body></w:document>")
        Dim done = page("99")
        Assert.True(Grade("4.4.4", done, done))
        ' Only themeTint changes, from 99 to 66, and the check tells the two apart.
        Assert.False(Grade("4.4.4", page("66"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_1_SmartArtTexts()
        ' Three diagram shapes. Leaving the third empty fails, so the texts are compared shape by
        ' shape.
        Dim done = AddPart(Of DiagramPersistLayoutPart)(Write("<w:p>" & SmartArt & "</w:p>"), Layout("資産", "負債", "資本"))
        Assert.True(Grade("4.5.1", done, done))
        Assert.False(Grade("4.5.1", AddPart(Of DiagramPersistLayoutPart)(Write("<w:p>" & SmartArt & "</w:p>"), Layout("資産", "負債", "")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_2_PageMargins()
        ' Top 1985 and bottom 1701 twips stay fixed. Left and right both take side: 1134 twips is
        ' 2 cm and 1701 is 3 cm, at 567 twips per cm.
        Dim margins = Function(side As String) Write(P("a") & "<w:sectPr><w:pgMar w:top=""1985"" w:right=""" & side & """ w:bottom=""1701"" w:left=""" & side & """/></w:sectPr>")
        Dim done = margins("1134")
        Assert.True(Grade("4.5.2", done, done))
        ' 3 cm on both sides fails against the answer's 2 cm.
        Assert.False(Grade("4.5.2", margins("1701"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_3_WordArtPlacedBeforeTheNextPage()
        ' The WordArt here is a text box whose run is colored 4472C4. It is aligned to the top of
        ' the margin, in the paragraph just before 簿記の五大要素とは. This anchor is written inline rather
        ' than through Anchor, so it has no behindDoc and no docPr.
        Dim art = Function(horizontal As String) Write("<w:p>" & Dr("<wp:anchor>" & horizontal & "<wp:positionV relativeFrom=""margin""><wp:align>top</wp:align></wp:positionV>" &
            TextBox("<w:p><w:r><w:rPr><w:color w:val=""4472C4""/></w:rPr><w:t>簿記を学ぼう</w:t></w:r></w:p>") & "</wp:anchor>") & "</w:p>" & P("簿記の五大要素とは"))
        Dim done = art("<wp:positionH relativeFrom=""margin""><wp:align>center</wp:align></wp:positionH>")
        Assert.True(Grade("4.5.3", done, done))
        ' A column-relative offset of 0, in place of centering on the margin, must fail.
        Assert.False(Grade("4.5.3", art("<wp:positionH relativeFrom=""column""><wp:posOffset>0</wp:posOffset></wp:positionH>"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_4_TableConvertedToTabbedText()
        Dim body = Function(inner As String) Write(P("それぞれの要素を理解しましょう。") & inner & P("これを式で表すと、資産－負債＝資本になります。"))
        ' The converted table is one paragraph whose two cell texts sit in separate runs, with a
        ' w:tab at the start of the second run.
        Dim done = body("<w:p><w:r><w:t>資産</w:t></w:r><w:r><w:tab/><w:t>現金</w:t></w:r></w:p>")
        Assert.True(Grade("4.5.4", done, done))
        ' The same two texts left as a two-cell table, between the same paragraphs, must fail.
        Assert.False(Grade("4.5.4", body(Tbl("", "資産", "現金")), done))
        Assert.False(GradeUnlogged("4.5.4", Write(P("それぞれの要素を理解しましょう。") & P("資産")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_5_ContentStatus()
        ' Mono's package rewrites its core properties on closing, without the cp prefix that Word
        ' writes and the class reads, so they are written in the zip itself.
        Dim core = Function(status As String) As String
                       ' The GUID makes the folder name unique under the temp path. The rebuilt
                       ' zip goes beside the folder as folder & ".docx".
                       Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
                       Compression.ZipFile.ExtractToDirectory(Write(P("a")), folder)
                       ' The first .psmdcp file found anywhere under the folder is overwritten
                       ' with a cp:coreProperties that holds only the given status markup.
                       ' Indexing the result with (0) throws when there is no such file.
                       File.WriteAllText(Directory.GetFiles(folder, "*.psmdcp", SearchOption.AllDirectories)(0),
                           "<cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"">" & status & "</cp:coreProperties>")
                       ' The folder is zipped back into a new package. The folder is then removed,
                       ' and the zip is left for Grade to read.
                       Compression.ZipFile.CreateFromDirectory(folder, folder & ".docx")
                       Directory.Delete(folder, True)
                       Return folder & ".docx"
                   End Function
        Dim done = core("<cp:contentStatus>最終版</cp:contentStatus>")
        Assert.True(Grade("4.5.5", done, done))
        ' An empty status leaves coreProperties with no contentStatus, and this must fail.
        Assert.False(Grade("4.5.5", core(""), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_6_GroupAltText()
        ' The alt text is the descr and title attributes on the docPr of an inline group named
        ' グループ化 47. The alt string is spliced in raw, with its own leading space.
        Dim group = Function(alt As String) Write("<w:p>" & Dr("<wp:inline><wp:docPr id=""47"" name=""グループ化 47""" & alt & "/></wp:inline>") & "</w:p>")
        Dim done = group(" descr=""簿記の流れ"" title=""簿記""")
        Assert.True(Grade("4.5.6", done, done))
        ' The same group with no descr or title must fail.
        Assert.False(Grade("4.5.6", group(""), done))
    End Sub

    <Fact>
    Public Sub Verifier4_5_7_BookmarkOnTheHeading()
        ' An inline figure whose docPr carries the title 簿記の五大要素. It follows the heading in every
        ' case that has both.
        Dim figure = "<w:p>" & Dr("<wp:inline><wp:docPr id=""1"" name=""図 1"" title=""簿記の五大要素""/></wp:inline>") & "</w:p>"
        ' The bookmark 要確認 spans the heading's run, starting before it and ending after it, with
        ' the matching id 0.
        Dim heading = "<w:p><w:bookmarkStart w:id=""0"" w:name=""要確認""/><w:r><w:t>簿記の五大要素とは</w:t></w:r><w:bookmarkEnd w:id=""0""/></w:p>"
        Dim done = Write(heading & figure)
        Assert.True(Grade("4.5.7", done, done))
        ' The heading without its bookmark, before the same figure, must fail.
        Assert.False(Grade("4.5.7", Write(P("簿記の五大要素とは") & figure), done))
        ' Without the heading, or without the figure.
        Assert.False(GradeUnlogged("4.5.7", Write(figure), done))
        Assert.False(GradeUnlogged("4.5.7", Write(heading), done))
    End Sub

    <Fact>
    Public Sub Verifier4_6_1_SmartArtTexts()
        ' Dropping the third shape altogether, not just emptying it, also fails.
        Dim done = AddPart(Of DiagramPersistLayoutPart)(Write("<w:p>" & SmartArt & "</w:p>"), Layout("簿記", "仕訳", "決算"))
        Assert.True(Grade("4.6.1", done, done))
        Assert.False(Grade("4.6.1", AddPart(Of DiagramPersistLayoutPart)(Write("<w:p>" & SmartArt & "</w:p>"), Layout("簿記", "仕訳")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_6_2_ActivitiesNumbered()
        ' All five activities get the same pPr, so each is numbered alike or none is.
        Dim items = Function(pPr As String) Write(String.Concat({"ラフティング", "山登り（トレッキング）", "パラグライダー", "熱気球", "マウンテンバイク"}.Select(Function(t) P(t, pPr))), numbering:=Numbering)
        ' numId 1 of Numbering, at level 0. The fail case passes an empty pPr, which leaves all
        ' five plain.
        Dim done = items("<w:pPr><w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr></w:pPr>")
        Assert.True(Grade("4.6.2", done, done))
        Assert.False(Grade("4.6.2", items(""), done))
        Assert.False(GradeUnlogged("4.6.2", Write(P("ラフティング")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_6_3_TableSplitByAnEmptyParagraph()
        ' A bare empty paragraph between two one-row tables splits the table.
        Dim done = Write(Tbl("", "a") & "<w:p/>" & Tbl("", "b"))
        Assert.True(Grade("4.6.3", done, done))
        ' One table with both rows and nothing between them must fail.
        Assert.False(Grade("4.6.3", Write("<w:tbl><w:tr><w:tc>" & P("a") & "</w:tc></w:tr><w:tr><w:tc>" & P("b") & "</w:tc></w:tr></w:tbl>"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_6_4_PictureStyleInTheTable()
        ' An inline picture inside a table cell. Only the picture's spPr varies.
        Dim picture = Function(spPr As String) Write("<w:tbl><w:tr><w:tc><w:p>" & Dr("<wp:inline>" & Graphic("http://schemas.openxmlformats.org/drawingml/2006/picture",
            "<pic:pic><pic:spPr>" & spPr & "</pic:spPr></pic:pic>") & "</wp:inline>") & "</w:p></w:tc></w:tr></w:tbl>")
        ' Ellipse geometry with a soft edge of 112500 EMU. A plain rectangle with no effect must
        ' fail.
        Dim done = picture("<a:prstGeom prst=""ellipse""/><a:effectLst><a:softEdge rad=""112500""/></a:effectLst>")
        Assert.True(Grade("4.6.4", done, done))
        Assert.False(Grade("4.6.4", picture("<a:prstGeom prst=""rect""/>"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_6_5_FooterFromTheGallery()
        ' The footer is a full-width, centered table (5000 fiftieths of a percent) with one
        ' 8504-twip column. Its cell holds a content control aliased 作成者, with caps and white
        ' theme-colored text around the name 山田. An empty paragraph follows the table.
        Dim footer = "<w:tbl><w:tblPr><w:tblW w:w=""5000"" w:type=""pct""/><w:jc w:val=""center""/></w:tblPr><w:tblGrid><w:gridCol w:w=""8504""/></w:tblGrid><w:tr><w:tc><w:sdt><w:sdtPr>" &
            "<w:rPr><w:caps/><w:color w:val=""FFFFFF"" w:themeColor=""background1""/></w:rPr><w:alias w:val=""作成者""/></w:sdtPr><w:sdtContent>" & P("山田") & "</w:sdtContent></w:sdt></w:tc></w:tr></w:tbl>" & P("")
        ' The same body is written with an empty settings argument, once with the footer and once
        ' without. Without the footer, the work must fail.
        Dim done = Write(P("a"), settings:="", footer:=footer)
        Assert.True(Grade("4.6.5", done, done))
        Assert.False(Grade("4.6.5", Write(P("a"), settings:=""), done))
        ' The name typed in the cell, without the control.
        Assert.False(GradeUnlogged("4.6.5", Write(P("a"), settings:="", footer:=Text.RegularExpressions.Regex.Replace(footer, "</?w:sdt(Content)?>|<w:sdtPr>.*</w:sdtPr>", "")), done))
        ' A control without run properties, or with the default color.
        Dim plain = Write(P("a"), settings:="", footer:=footer.Replace("<w:rPr><w:caps/><w:color w:val=""FFFFFF"" w:themeColor=""background1""/></w:rPr>", ""))
        ' A control whose run properties are removed still passes as its own answer.
        Assert.True(Grade("4.6.5", plain, plain))
        Dim uncolored = Write(P("a"), settings:="", footer:=footer.Replace("<w:color w:val=""FFFFFF"" w:themeColor=""background1""/>", ""))
        ' Likewise a control that keeps caps but has no color passes as its own answer.
        Assert.True(Grade("4.6.5", uncolored, uncolored))
    End Sub

    <Fact>
    Public Sub Verifier4_7_1_TableOfContents()
        ' tabbed builds a table of contents in a block content control after 表紙. It holds 内容, an
        ' empty paragraph, two hyperlink entries to _Toc1 with the given tabs and paragraph-mark
        ' run properties, and a closing empty paragraph.
        Dim tabbed = Function(tabs As String, rPr As String) Write(P("表紙") & "<w:sdt><w:sdtContent>" & P("内容") & P("") & String.Concat({"はじめに", "施設"}.Select(Function(t) "<w:p><w:pPr>" & tabs & "<w:rPr>" &
            rPr & "</w:rPr></w:pPr><w:hyperlink w:anchor=""_Toc1""><w:r><w:t>" & t & "</w:t></w:r></w:hyperlink></w:p>")) & P("") & "</w:sdtContent></w:sdt>")
        ' toc sets a right tab with a dot leader at 8494 twips on each entry.
        Dim toc = Function(rPr As String) tabbed("<w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""8494""/></w:tabs>", rPr)
        Dim done = toc("<w:b/><w:caps/>")
        Assert.True(Grade("4.7.1", done, done))
        ' Entries without bold and caps must fail.
        Assert.False(Grade("4.7.1", toc(""), done))
        ' Without the heading, or with entries that set no tabs.
        Assert.False(GradeUnlogged("4.7.1", Write(P("表紙")), done))
        Assert.False(GradeUnlogged("4.7.1", tabbed("", "<w:b/><w:caps/>"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_7_2_GothicFontOverTheRange()
        ' The fonts go on both paragraph marks and on the second paragraph's run. Paragraph a lies
        ' outside the range and is never formatted.
        Dim range = Function(fonts As String) Write(P("a") & P("お電話でのお問い合わせ", "<w:pPr><w:rPr>" & fonts & "</w:rPr></w:pPr>") &
            "<w:p><w:pPr><w:rPr>" & fonts & "</w:rPr></w:pPr><w:r><w:rPr>" & fonts & "</w:rPr><w:t>当日、利用開始前に所定の手続きを行っていただきます。</w:t></w:r></w:p>")
        Dim done = range(Gothic)
        Assert.True(Grade("4.7.2", done, done))
        Assert.False(Grade("4.7.2", range(""), done))
        ' Neither the fonts nor the second paragraph are present, and this must fail.
        Assert.False(GradeUnlogged("4.7.2", Write(P("a") & P("お電話でのお問い合わせ")), done))
    End Sub

    <Fact>
    Public Sub Verifier4_7_3_TextBoxText()
        ' The text box holds the name and then the address, each in its own paragraph. Its anchor
        ' has no docPr name.
        Dim box = Function(name As String) Write("<w:p>" & Anchor(TextBox(P(name) & P("山野沢市三吉１２３４－５"))) & "</w:p>")
        Dim done = box("山野沢少年自然の家")
        Assert.True(Grade("4.7.3", done, done))
        ' The name with （仮称） added fails, so containing the answer's text is not enough.
        Assert.False(Grade("4.7.3", box("山野沢少年自然の家（仮称）"), done))
        ' Without the text box, or without the name in it.
        Assert.False(GradeUnlogged("4.7.3", Write(P("山野沢少年自然の家")), done))
        Assert.False(GradeUnlogged("4.7.3", Write("<w:p>" & Anchor(TextBox(P("山野沢市三吉１２３４－５"))) & "</w:p>"), done))
    End Sub

    <Fact>
    Public Sub Verifier4_7_4_CaptionAboveTheTable()
        Dim table = Tbl("", "スクリーン、ボード、演台、机、椅子、マイク、アンプ")
        ' The caption reads 表 1 屋内施設の種類. It is built from a text run, a SEQ 表 field showing 1, and
        ' a second text run, and it sits between 屋内施設 and the table.
        Dim done = Write(P("屋内施設") & "<w:p><w:r><w:t xml:space=""preserve"">表 </w:t></w:r><w:fldSimple w:instr="" SEQ 表 \* ARABIC ""><w:r><w:t>1</w:t></w:r></w:fldSimple>" &
            "<w:r><w:t xml:space=""preserve""> 屋内施設の種類</w:t></w:r></w:p>" & table)
        Assert.True(Grade("4.7.4", done, done))
        ' The table directly after its heading, with no caption, must fail.
        Assert.False(Grade("4.7.4", Write(P("屋内施設") & table), done))
    End Sub

End Class
