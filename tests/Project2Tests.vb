''' <summary>
''' Tasks 2.x: each class graded through the example on a work document where the task is done
''' (passes) and on one where it is not (fails), beside a model answer made for the task.
''' </summary>
Public Class Project2Tests

    ''' <summary>Run properties that Word writes for Japanese text.</summary>
    Private Const Jp As String = "<w:rPr><w:rFonts w:hint='eastAsia'/></w:rPr>"

    ''' <summary>A paragraph with properties inside w:pPr.</summary>
    Private Function PP(text As String, pPr As String) As String
        ' With an empty pPr string the paragraph still gets an empty w:pPr element, as in the
        ' unformatted neighbours of 2.7.3 and the unaligned cells of 2.6.4.
        Return P(text, "<w:pPr>" & pPr & "</w:pPr>")
    End Function

    ''' <summary>A paragraph of the list numId at level ilvl.</summary>
    Private Function Item(text As String, numId As Integer, Optional ilvl As Integer = 0) As String
        ' w:ilvl is written before w:numId, the order w:numPr requires. Numbering defines only
        ' level 0, so the default ilvl is the only level with a definition: Item(t, 2) shows ◆ and
        ' Item(t, 3) shows "%1.".
        Return PP(text, "<w:numPr><w:ilvl w:val='" & ilvl & "'/><w:numId w:val='" & numId & "'/></w:numPr>")
    End Function

    ''' <summary>Two bullet lists (0: ●, 1: ◆) and a numbered one (2: %1.); num n+1 uses abstract n, num 4 abstract 2.</summary>
    Private Const Numbering As String =
        "<w:abstractNum w:abstractNumId='0'><w:lvl w:ilvl='0'><w:numFmt w:val='bullet'/><w:lvlText w:val='●'/><w:pPr><w:ind w:left='420' w:hanging='420'/></w:pPr></w:lvl></w:abstractNum>" &
        "<w:abstractNum w:abstractNumId='1'><w:lvl w:ilvl='0'><w:numFmt w:val='bullet'/><w:lvlText w:val='◆'/><w:pPr><w:ind w:left='840' w:hanging='420'/></w:pPr></w:lvl></w:abstractNum>" &
        "<w:abstractNum w:abstractNumId='2'><w:lvl w:ilvl='0'><w:start w:val='1'/><w:numFmt w:val='decimal'/><w:lvlText w:val='%1.'/><w:pPr><w:ind w:left='840' w:hanging='420'/></w:pPr></w:lvl></w:abstractNum>" &
        "<w:num w:numId='1'><w:abstractNumId w:val='0'/></w:num><w:num w:numId='2'><w:abstractNumId w:val='1'/></w:num>" &
        "<w:num w:numId='3'><w:abstractNumId w:val='2'/></w:num><w:num w:numId='4'><w:abstractNumId w:val='2'/></w:num>"

    ''' <summary>A table of one row per given row, cells split by '|'.</summary>
    Private Function Table(ParamArray rows As String()) As String
        ' Each row string is split on '|' and every piece becomes one cell. Table("園児|保護者", "|")
        ' gives a first row of two cells with text and a second row of two empty cells; Table("a")
        ' gives one row of one cell.
        Return "<w:tbl>" & String.Concat(rows.Select(Function(r) "<w:tr>" & String.Concat(r.Split("|"c).Select(Function(c) "<w:tc>" & P(c) & "</w:tc>")) & "</w:tr>")) & "</w:tbl>"
    End Function

    ''' <summary>A floating drawing: anchor holds the position, size and wrap elements.</summary>
    Private Function Anchor(name As String, placement As String, Optional graphicData As String = "") As String
        ' With simplePos='0' the wp:simplePos point is not used, and the position comes from the
        ' positionH and positionV in placement. Placement must hold positionH, positionV, extent
        ' and wrap in that order, because wp:anchor takes them before wp:docPr.
        Return "<w:drawing><wp:anchor simplePos='0' relativeHeight='1' behindDoc='0' locked='0' layoutInCell='1' allowOverlap='1'><wp:simplePos x='0' y='0'/>" &
            placement & "<wp:docPr id='1' name='" & name & "'/><a:graphic><a:graphicData uri='x'>" & graphicData & "</a:graphicData></a:graphic></wp:anchor></w:drawing>"
    End Function

    ''' <summary>An inline drawing in its own run.</summary>
    Private Function Inline(name As String, Optional graphicData As String = "") As String
        ' The extent of 1 by 1 EMU only fills the required wp:extent. Callers that need a shape,
        ' alt text or text-box content pass it as graphicData or change the markup afterwards.
        Return "<w:r><w:drawing><wp:inline><wp:extent cx='1' cy='1'/><wp:docPr id='1' name='" & name & "'/><a:graphic><a:graphicData uri='x'>" &
            graphicData & "</a:graphicData></a:graphic></wp:inline></w:drawing></w:r>"
    End Function

    ''' <summary>Adds a SmartArt drawing part to the document for each shape tree.</summary>
    Private Function WithDiagrams(path As String, ParamArray shapes As String()) As String
        ' One DiagramPersistLayoutPart is added per shape tree, in argument order. In 2.5.3 the
        ' answer gets two parts, the first holding only the "炭水化物" shape.
        For Each tree In shapes
            ' Only the dsp prefix is declared here; Ns is appended to the root's declarations for
            ' the other prefixes the shapes use, such as a:.
            AddPart(Of DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart)(path, "<dsp:drawing xmlns:dsp='http://schemas.microsoft.com/office/drawing/2008/diagram' " & Ns & "><dsp:spTree>" & tree & "</dsp:spTree></dsp:drawing>")
        Next
        ' Returning the same path lets the call wrap Write(...) directly, so a graded document and
        ' its diagram parts are built in one expression.
        Return path
    End Function

    ''' <summary>A SmartArt shape with its text.</summary>
    Private Function Shape(text As String, Optional spPr As String = "") As String
        ' An empty spPr gives a shape with no 3D scene or bevel. 2.5.3 passes its threeD markup
        ' here to mark the shapes that were done.
        Return "<dsp:sp><dsp:spPr>" & spPr & "</dsp:spPr><dsp:txBody><a:p><a:r><a:t>" & text & "</a:t></a:r></a:p></dsp:txBody></dsp:sp>"
    End Function

    <Fact>
    Public Sub Verifier2_1_2()
        ' One run carries the whole title formatting: eastAsia font hint, bold, accent4 colour,
        ' size and szCs, a w14 text outline and a 3D extrusion whose contour colour is accent4
        ' with a luminance modifier. The cases below each remove one of these pieces.
        Dim title = "<w:p><w:r><w:rPr><w:rFonts w:hint='eastAsia'/><w:b/><w:color w:val='FFC000' w:themeColor='accent4'/><w:sz w:val='56'/><w:szCs w:val='56'/>" &
            "<w14:textOutline w14:w='9525' w14:cap='flat' w14:cmpd='sng' w14:algn='ctr'><w14:noFill/><w14:prstDash w14:val='solid'/><w14:round/></w14:textOutline>" &
            "<w14:props3d w14:extrusionH='57150' w14:contourW='12700' w14:prstMaterial='warmMatte'><w14:contourClr><w14:schemeClr w14:val='accent4'><w14:lumMod w14:val='75000'/></w14:schemeClr></w14:contourClr></w14:props3d>" &
            "</w:rPr><w:t>いも堀り会のご案内</w:t></w:r></w:p>"
        Dim answer = Write(title)
        ' A fresh Write of the same markup is graded, not the answer itself, so the pass does not
        ' depend on comparing a file with itself.
        Assert.True(Grade("2.1.2", Write(title), answer))
        Assert.False(Grade("2.1.2", Write("<w:p><w:r>" & Jp & "<w:t>いも堀り会のご案内</w:t></w:r></w:p>"), answer))
        ' A run without text before the title; a title split in two runs, without a font hint, without a contour colour or its luminance.
        Assert.True(Grade("2.1.2", Write(title.Replace("<w:p>", "<w:p><w:r><w:lastRenderedPageBreak/></w:r>")), answer))
        Assert.False(GradeUnlogged("2.1.2", Write("<w:p><w:r><w:t>いも堀り</w:t></w:r><w:r><w:t>会のご案内</w:t></w:r></w:p>"), answer))
        Assert.False(GradeUnlogged("2.1.2", Write(title.Replace("<w:rFonts w:hint='eastAsia'/>", "")), answer))
        Assert.False(GradeUnlogged("2.1.2", Write(title.Replace("<w14:contourClr><w14:schemeClr w14:val='accent4'><w14:lumMod w14:val='75000'/></w14:schemeClr></w14:contourClr>", "")), answer))
        ' Here w14:contourClr and its accent4 scheme colour stay, and only the 75000 luminance
        ' modifier is removed.
        Assert.False(GradeUnlogged("2.1.2", Write(title.Replace("<w14:lumMod w14:val='75000'/>", "")), answer))
        ' Title runs without run properties in both documents.
        Dim plain = Write(P("いも堀り会のご案内"))
        ' The same plain document is both work and answer. With no run properties on either side,
        ' this expects a pass rather than a failure or an exception.
        Assert.True(Grade("2.1.2", plain, plain))
    End Sub

    <Fact>
    Public Sub Verifier2_1_3()
        ' The final w:sectPr comes after the target paragraph at body level. It closes the last
        ' section and has different rsid values from the break added in the done document.
        Dim target = P("*** 参加確認書 ***") & "<w:sectPr w:rsidR='00000002' w:rsidSect='00000002'/>"
        ' The done document adds a second w:sectPr inside the first paragraph's properties, which
        ' is a section break after "ご案内". The not-done document below has only the body-level
        ' section.
        Dim done = Write(PP("ご案内", "<w:sectPr w:rsidR='00000001' w:rsidSect='00000001'/>") & target)
        Assert.True(Grade("2.1.3", done, done))
        Assert.False(Grade("2.1.3", Write(P("ご案内") & target), done))
    End Sub

    <Fact>
    Public Sub Verifier2_1_4()
        Dim around = "<w:jc w:val='center'/>"
        ' Only the middle paragraph has the spacing of 180 before and after. Its centred
        ' neighbours make sure the grade looks at the right paragraph.
        Dim answer = Write(PP("ご案内", around) & PP("参加・不参加", "<w:spacing w:before='180' w:after='180'/>") & PP("氏名", around))
        Assert.True(Grade("2.1.4", Write(PP("ご案内", around) & PP("参加・不参加", "<w:spacing w:before='180' w:after='180'/>") & PP("氏名", around)), answer))
        ' In the failing work the target paragraph carries the neighbours' centring instead of the
        ' spacing.
        Assert.False(Grade("2.1.4", Write(PP("ご案内", around) & PP("参加・不参加", around) & PP("氏名", around)), answer))
        ' The target as the first paragraph; neighbours without paragraph properties.
        Assert.True(Grade("2.1.4", Write(PP("参加・不参加", "<w:spacing w:before='180' w:after='180'/>") & PP("氏名", around)), answer))
        Dim plain = Write(P("ご案内") & PP("参加・不参加", "<w:spacing w:before='180' w:after='180'/>") & P("氏名"))
        Assert.True(Grade("2.1.4", plain, plain))
    End Sub

    <Fact>
    Public Sub Verifier2_1_5()
        ' The answer puts a two-row table after the heading, built as in Table. The failing work
        ' has the heading alone.
        Dim answer = Write(P("参加者氏名") & Table("園児|保護者", "|"))
        Assert.True(Grade("2.1.5", Write(P("参加者氏名") & Table("園児|保護者", "|")), answer))
        Assert.False(Grade("2.1.5", Write(P("参加者氏名")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_1_6()
        ' The reference run uses character style a5 and footnote id 1, which matches the
        ' w:footnote id in footnotes. Write is given footnotes as a separate argument.
        Dim body = "<w:p><w:r><w:t>参加は園児と家族の計3名まで</w:t></w:r><w:r><w:rPr><w:rStyle w:val='a5'/></w:rPr><w:footnoteReference w:id='1'/></w:r></w:p>"
        ' The footnote text starts with a space, and xml:space='preserve' keeps it.
        Dim footnotes = "<w:footnote w:id='1'><w:p><w:r><w:rPr><w:rStyle w:val='a5'/></w:rPr><w:footnoteRef/></w:r><w:r><w:t xml:space='preserve'> 両親または兄弟姉妹</w:t></w:r></w:p></w:footnote>"
        Dim answer = Write(body, footnotes:=footnotes)
        Assert.True(Grade("2.1.6", Write(body, footnotes:=footnotes), answer))
        Assert.False(Grade("2.1.6", Write(P("参加は園児と家族の計3名まで")), answer))
        ' P("a") lacks even the target sentence, so this case expects a fail and not an error when
        ' the paragraph cannot be found.
        Assert.False(GradeUnlogged("2.1.6", Write(P("a")), answer))
    End Sub

    ''' <summary>The text box as Word writes it, with its VML fallback; horizontal places it.</summary>
    Private Function TextBox(horizontal As String) As String
        ' The text box is inside mc:AlternateContent: the wps choice holds the anchored drawing
        ' with the text "入場無料！", and the fallback holds a VML shape with the same name. Only
        ' positionH changes between cases, through horizontal.
        Return "<w:p><w:r><mc:AlternateContent><mc:Choice Requires='wps'>" &
            Anchor("テキスト ボックス 2", horizontal & "<wp:positionV relativeFrom='paragraph'><wp:posOffset>12065</wp:posOffset></wp:positionV>" &
                "<wp:extent cx='1440000' cy='540000'/><wp:wrapSquare wrapText='bothSides'/>",
                "<wps:wsp><wps:cNvSpPr txBox='1'/><wps:spPr/><wps:txbx><w:txbxContent>" & P("入場無料！") & "</w:txbxContent></wps:txbx><wps:bodyPr/></wps:wsp>") &
            "</mc:Choice><mc:Fallback><w:pict><v:shape id='テキスト ボックス 2' type='#_x0000_t202'/></w:pict></mc:Fallback></mc:AlternateContent></w:r></w:p>"
    End Function

    <Fact>
    Public Sub Verifier2_2_1()
        ' The answer aligns the box to the right of the margin. The failing work places it at
        ' offset 0 from the column instead.
        Dim right = "<wp:positionH relativeFrom='margin'><wp:align>right</wp:align></wp:positionH>"
        Dim answer = Write(TextBox(right))
        Assert.True(Grade("2.2.1", Write(TextBox(right)), answer))
        Assert.False(Grade("2.2.1", Write(TextBox("<wp:positionH relativeFrom='column'><wp:posOffset>0</wp:posOffset></wp:positionH>")), answer))
        ' In line with text.
        Assert.False(GradeUnlogged("2.2.1", Write("<w:p>" & Inline("テキスト ボックス 2", "<wps:wsp><wps:txbx><w:txbxContent>" & P("入場無料！") & "</w:txbxContent></wps:txbx></wps:wsp>") & "</w:p>"), answer))
    End Sub

    ''' <summary>The two pictures with the shapes given.</summary>
    Private Function Pictures(flower As String, pressed As String) As String
        ' Each picture is an inline drawing whose pic:spPr holds only a preset geometry, so the
        ' prst value is the one difference between cases.
        Dim picture = Function(name As String, prst As String) Inline(name, "<pic:pic><pic:spPr><a:prstGeom prst='" & prst & "'/></pic:spPr></pic:pic>")
        ' Both pictures share one paragraph, in the order flower then pressed flower. In 2.2.2
        ' only the first one's shape differs: ellipse in the answer, rect in the failing work.
        Return "<w:p>" & picture("フラワー3.jpg", flower) & picture("押し花3.jpg", pressed) & "</w:p>"
    End Function

    <Fact>
    Public Sub Verifier2_2_2()
        Dim answer = Write(Pictures("ellipse", "rect"))
        Assert.True(Grade("2.2.2", Write(Pictures("ellipse", "rect")), answer))
        Assert.False(Grade("2.2.2", Write(Pictures("rect", "rect")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_3()
        ' The group's anchor always has zero offsets and a 1 by 1 extent, and the wrap element is
        ' appended last. So square wrap and top-and-bottom wrap differ in nothing else.
        Dim group = Function(wrap As String) Write("<w:p><w:r>" & Anchor("グループ化 42", "<wp:positionH relativeFrom='column'><wp:posOffset>0</wp:posOffset></wp:positionH><wp:positionV relativeFrom='paragraph'><wp:posOffset>0</wp:posOffset></wp:positionV><wp:extent cx='1' cy='1'/>" & wrap) & "</w:r></w:p>")
        Dim answer = group("<wp:wrapSquare wrapText='bothSides'/>")
        Assert.True(Grade("2.2.3", group("<wp:wrapSquare wrapText='bothSides'/>"), answer))
        Assert.False(Grade("2.2.3", group("<wp:wrapTopAndBottom/>"), answer))
        ' Here the group is inline, so the document has no anchor or wrap element to read.
        Assert.False(GradeUnlogged("2.2.3", Write("<w:p>" & Inline("グループ化 42") & "</w:p>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_4()
        ' The styles part defines character style a5 with the name Intense Emphasis; styled refers
        ' to it by id only.
        Dim styles = "<w:style w:type='character' w:styleId='a5'><w:name w:val='Intense Emphasis'/></w:style>"
        Dim head = P("＜会場へのアクセス＞") & P("電車でお越しの方")
        ' The style is put both on the paragraph mark's run properties and on the text run, as in
        ' the styled paragraph the answer expects.
        Dim styled = "<w:p><w:pPr><w:rPr><w:rStyle w:val='a5'/></w:rPr></w:pPr><w:r><w:rPr><w:rStyle w:val='a5'/></w:rPr><w:t>山北駅前の大通りを右に進み、</w:t></w:r></w:p>"
        Dim answer = Write(head & styled, styles)
        Assert.True(Grade("2.2.4", Write(head & styled, styles), answer))
        Assert.False(Grade("2.2.4", Write(head & P("山北駅前の大通りを右に進み、"), styles), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_5()
        ' w:background sits beside w:body in w:document: the body's end tag lets it in.
        Dim done = Write(P("a") & "</w:body><w:background w:color='FFC000' w:themeColor='accent4'/><w:body>")
        Assert.True(Grade("2.2.5", done, done))
        Assert.False(Grade("2.2.5", Write(P("a")), done))
    End Sub

    <Fact>
    Public Sub Verifier2_3_1()
        ' All margins except the top are fixed, so the top margin is the only value that can
        ' decide the grade (1418 passes, 1985 fails).
        Dim margins = Function(top As Integer) Write(P("a") & "<w:sectPr><w:pgMar w:top='" & top & "' w:right='1701' w:bottom='1701' w:left='1701' w:header='851' w:footer='992' w:gutter='0'/></w:sectPr>")
        Dim answer = margins(1418)
        Assert.True(Grade("2.3.1", margins(1418), answer))
        Assert.False(Grade("2.3.1", margins(1985), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_2()
        ' Only the first row has w:tblHeader, marking it as a header row that repeats. The plain
        ' Table("項目", "a") below has no row properties at all.
        Dim answer = Write("<w:tbl><w:tr><w:trPr><w:tblHeader/></w:trPr><w:tc>" & P("項目") & "</w:tc></w:tr><w:tr><w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>")
        Assert.True(Grade("2.3.2", answer, answer))
        Assert.False(Grade("2.3.2", Write(Table("項目", "a")), answer))
        ' This repeats the previous case through GradeUnlogged with the same inputs.
        Assert.False(GradeUnlogged("2.3.2", Write(Table("項目", "a")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_3()
        ' Both styles are table styles: a3 named Table Grid and 4-1 named Grid Table 4 Accent 1.
        ' The work's second table refers to one of them by id.
        Dim styles = "<w:style w:type='table' w:styleId='a3'><w:name w:val='Table Grid'/></w:style><w:style w:type='table' w:styleId='4-1'><w:name w:val='Grid Table 4 Accent 1'/></w:style>"
        ' Only the second table gets a w:tblPr with a style. The first table and the empty
        ' paragraph stay unstyled, so the grade has to pick the table after the empty paragraph.
        Dim tables = Function(style As String) Write(Table("a") & P("") & Table("b").Replace("<w:tbl>", "<w:tbl><w:tblPr><w:tblStyle w:val='" & style & "'/></w:tblPr>"), styles)
        Dim answer = tables("4-1")
        Assert.True(Grade("2.3.3", tables("4-1"), answer))
        Assert.False(Grade("2.3.3", tables("a3"), answer))
        ' The answer's style under another id in the work.
        Assert.True(Grade("2.3.3", Write(Table("a") & P("") & Table("b").Replace("<w:tbl>", "<w:tbl><w:tblPr><w:tblStyle w:val='41'/></w:tblPr>"), styles.Replace("'4-1'", "'41'")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_4()
        ' The watermark is a block content control from the Watermarks gallery in the header.
        ' Inside it a VML shape has a text path with the text "社外秘", a silver fill and half
        ' opacity; 2.3.4 fails without the opacity.
        Dim header = "<w:sdt><w:sdtPr><w:docPartObj><w:docPartGallery w:val='Watermarks'/></w:docPartObj></w:sdtPr><w:sdtContent><w:p><w:r><w:pict>" &
            "<v:shape id='PowerPlusWaterMarkObject' style='position:absolute;width:424pt;height:212pt;rotation:315;mso-position-horizontal:center;mso-position-horizontal-relative:margin;mso-position-vertical:center;mso-position-vertical-relative:margin' fillcolor='silver' stroked='f'>" &
            "<v:fill opacity='.5'/><v:textpath style='font-family:&quot;ＭＳ 明朝&quot;;font-size:1pt' string='社外秘'/></v:shape></w:pict></w:r></w:p></w:sdtContent></w:sdt>"
        ' The header is passed through Write's header argument. The failing work has a header
        ' holding only an empty paragraph.
        Dim done = Write(P("a"), header:=header)
        Assert.True(Grade("2.3.4", done, done))
        Assert.False(Grade("2.3.4", Write(P("a"), header:=P("")), done))
        Assert.False(GradeUnlogged("2.3.4", Write(P("a"), header:=header.Replace(" opacity='.5'", "")), done))
    End Sub

    <Fact>
    Public Sub Verifier2_4_1()
        ' The run sits inside w:hyperlink with r:id rId9. The hyperlinks entry handed to Write
        ' starts with the same id, so the link's relationship resolves.
        Dim link = "<w:p><w:hyperlink r:id='rId9'><w:r><w:t>にこやか健康保険組合　広報部</w:t></w:r></w:hyperlink></w:p>"
        Dim answer = Write(link, hyperlinks:={"rId9 http://www.kenpo123.com/"})
        Assert.True(Grade("2.4.1", Write(link, hyperlinks:={"rId9 http://www.kenpo123.com/"}), answer))
        Assert.False(Grade("2.4.1", Write(P("にこやか健康保険組合　広報部")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_2()
        Dim before = P("自己管理できているか、下の項目をチェックしてみましょう。")
        Dim after = P("規則正しい睡眠と休息を！")
        ' Each item is a box character, then a tab and the text, in separate runs. The failing
        ' work holds the same text as a two-column table, so the answer is text with tabs between
        ' the two fields.
        Dim items = "<w:p><w:r><w:t>□</w:t></w:r><w:r><w:tab/><w:t>朝食をとる</w:t></w:r></w:p><w:p><w:r><w:t>□</w:t></w:r><w:r><w:tab/><w:t>よく眠る</w:t></w:r></w:p>"
        Dim answer = Write(before & items & after)
        Assert.True(Grade("2.4.2", Write(before & items & after), answer))
        Assert.False(Grade("2.4.2", Write(before & Table("□|朝食をとる", "□|よく眠る") & after), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_3()
        ' The date content control follows the text run inside the same paragraph. The w:date
        ' element in its properties marks it as a date picker.
        Dim control = "<w:p><w:r><w:t>血圧の測り方</w:t></w:r><w:sdt><w:sdtPr><w:date/></w:sdtPr><w:sdtContent><w:r><w:t>2016年4月1日</w:t></w:r></w:sdtContent></w:sdt></w:p>"
        Dim answer = Write(control)
        Assert.True(Grade("2.4.3", Write(control), answer))
        Assert.False(Grade("2.4.3", Write(P("血圧の測り方")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_4()
        ' The footnote numbering format is set in the final section's w:footnotePr. The failing
        ' work has an empty w:sectPr.
        Dim answer = Write(P("a") & "<w:sectPr><w:footnotePr><w:numFmt w:val='decimalEnclosedCircle'/></w:footnotePr></w:sectPr>")
        Assert.True(Grade("2.4.4", Write(P("a") & "<w:sectPr><w:footnotePr><w:numFmt w:val='decimalEnclosedCircle'/></w:footnotePr></w:sectPr>"), answer))
        Assert.False(Grade("2.4.4", Write(P("a") & "<w:sectPr/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_1()
        Dim before = P("果物などで、食物繊維やビタミンを摂取します。")
        Dim after = P("3つの栄養素")
        Dim nodes = Shape("炭水化物") & Shape("たんぱく質") & Shape("ビタミン")
        ' The answer has an inline drawing named "図表 1" between the two paragraphs and a diagram
        ' part with three shapes. The failing work has neither, only the surrounding paragraphs.
        Dim answer = WithDiagrams(Write(before & "<w:p>" & Inline("図表 1") & "</w:p>" & after), nodes)
        Assert.True(Grade("2.5.1", WithDiagrams(Write(before & "<w:p>" & Inline("図表 1") & "</w:p>" & after), nodes), answer))
        Assert.False(Grade("2.5.1", Write(before & after), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_3()
        Dim body = P("すべての食品群から偏りなく摂るように心がけましょう。") & "<w:p>" & Inline("図表 2") & "</w:p>" & P("その他こころがけたいこと")
        Dim first = Shape("炭水化物")
        ' threeD holds a scene3d with a camera and light rig, and a shape 3D with a circle top
        ' bevel. These are the pieces the flat shapes below lack one or the other of.
        Dim threeD = "<a:scene3d><a:camera prst='isometricOffAxis1Right'/><a:lightRig rig='threePt' dir='t'/></a:scene3d><a:sp3d><a:bevelT prst='circle'/></a:sp3d>"
        Dim done = Shape("内臓の働きをよくする", threeD) & Shape("骨や歯をつくる", threeD)
        Dim answer = WithDiagrams(Write(body), first, done)
        Dim notDone = WithDiagrams(Write(body), first, Shape("内臓の働きをよくする") & Shape("骨や歯をつくる"))
        Assert.True(Grade("2.5.3", WithDiagrams(Write(body), first, done), answer))
        Assert.False(Grade("2.5.3", notDone, answer))
        ' With real:=True the work has only the diagram part with the done shapes, not the first
        ' part. The pass is still expected, while notDone fails in both modes.
        Assert.True(Grade("2.5.3", WithDiagrams(Write(body), done), answer, real:=True))
        Assert.False(Grade("2.5.3", notDone, answer, real:=True))
        ' Without the anchor paragraphs.
        Dim noAnchors = WithDiagrams(Write("<w:p>" & Inline("図表 2") & "</w:p>"), first, done)
        Assert.False(GradeUnlogged("2.5.3", noAnchors, answer))
        Assert.False(GradeUnlogged("2.5.3", noAnchors, answer, real:=True))
        ' Shape pairs without a 3D scene and 3D shape, or without a top bevel.
        Dim flat = WithDiagrams(Write(body), first, done & Shape("矢印") & Shape("線", threeD.Replace("<a:bevelT prst='circle'/>", "")))
        Assert.True(Grade("2.5.3", flat, flat))
        Assert.True(Grade("2.5.3", flat, flat, real:=True))
    End Sub

    <Fact>
    Public Sub Verifier2_5_4()
        Dim others = String.Concat({"その他こころがけたいこと", "栄養面と合わせて、普段の生活面でも", "栄養素のバランスがとれていても、朝食を抜いたり",
                                    "お酒はカロリーも高いうえに、カルシウム", "健康な生活を送るために、食事とともに心がけたいのが"}.Select(Function(t) P(t)))
        ' numId 1 gives the ● bullet and numId 2 the ◆ bullet, through abstract definitions 0 and
        ' 1. The paragraphs in others come first and stay unnumbered.
        Dim bullets = Function(numId As Integer) Write(others & Item("食事の時間", numId) & Item("アルコールは控えめに", numId) & Item("適度な運動", numId), numbering:=Numbering)
        Dim answer = bullets(2)
        Assert.True(Grade("2.5.4", bullets(2), answer))
        ' The items keep a bullet in the failing work, but the ● one from numId 1. So the grade
        ' must compare the bullet's definition, not only whether a list exists.
        Assert.False(Grade("2.5.4", bullets(1), answer))
        ' Without a target paragraph, without its bullets, without a mistake paragraph.
        Assert.False(GradeUnlogged("2.5.4", Write(others, numbering:=Numbering), answer))
        Assert.False(GradeUnlogged("2.5.4", Write(others & P("食事の時間") & P("アルコールは控えめに") & P("適度な運動"), numbering:=Numbering), answer))
        ' All three items keep their ◆ bullets, but the paragraphs in others are gone.
        Assert.False(GradeUnlogged("2.5.4", Write(Item("食事の時間", 2) & Item("アルコールは控えめに", 2) & Item("適度な運動", 2), numbering:=Numbering), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_5()
        ' The run keeps the eastAsia font hint and adds w:i. The failing work has the same
        ' sentence as a plain paragraph.
        Dim italic = Function(text As String) "<w:p><w:r><w:rPr><w:rFonts w:hint='eastAsia'/><w:i/></w:rPr><w:t>" & text & "</w:t></w:r></w:p>"
        Dim answer = Write(P("栄養面") & italic("生活面でも次の項目をこころがけましょう。") & P("食事の時間"))
        Assert.True(Grade("2.5.5", Write(P("栄養面") & italic("生活面でも次の項目をこころがけましょう。") & P("食事の時間")), answer))
        Assert.False(Grade("2.5.5", Write(P("栄養面") & P("生活面でも次の項目をこころがけましょう。") & P("食事の時間")), answer))
        Assert.False(GradeUnlogged("2.5.5", Write(P("a")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_6()
        ' alt is inserted right after the name attribute of the picture's wp:docPr. The bookmark
        ' "記事1" surrounds the picture run in the same paragraph.
        Dim picture = Function(alt As String) Write("<w:p><w:bookmarkStart w:id='0' w:name='記事1'/>" &
            Inline("図 1").Replace("name='図 1'", "name='図 1'" & alt) & "<w:bookmarkEnd w:id='0'/></w:p>")
        Dim answer = picture(" title='野菜' descr='緑黄色野菜の写真'")
        Assert.True(Grade("2.5.6", picture(" title='野菜' descr='緑黄色野菜の写真'"), answer))
        Assert.False(Grade("2.5.6", picture(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_7()
        ' The description is passed to Write as its own argument, not as body markup, and the
        ' failing work omits it.
        Dim answer = Write(P("a"), description:="健康だより 4月号")
        Assert.True(Grade("2.5.7", Write(P("a"), description:="健康だより 4月号"), answer))
        Assert.False(Grade("2.5.7", Write(P("a")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_1()
        ' Both runs carry the Jp properties; the changed word "焼成温度" is its own run followed by
        ' the rest of the sentence.
        Dim answer = Write("<w:p><w:r>" & Jp & "<w:t>焼成温度</w:t></w:r><w:r>" & Jp & "<w:t>は1200度</w:t></w:r></w:p>")
        Assert.True(Grade("2.6.1", answer, answer))
        Assert.False(Grade("2.6.1", Write("<w:p><w:r>" & Jp & "<w:t>焼く温度は1200度</w:t></w:r></w:p>"), answer))
        ' A target run without run properties; a run without text before it.
        Assert.True(Grade("2.6.1", Write("<w:p><w:r><w:t>焼成温度</w:t></w:r><w:r><w:t>は1200度</w:t></w:r></w:p>"), answer))
        ' A run with only a tab precedes the word, and the word's run is not followed by "は1200度".
        ' Both this case and the one before expect a pass.
        Assert.True(Grade("2.6.1", Write("<w:p><w:r><w:tab/></w:r><w:r>" & Jp & "<w:t>焼成温度</w:t></w:r></w:p>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_2()
        ' The two headings use bullet list 1. The industrial items use decimal num 3, and the
        ' handmade items use handNumId with a description paragraph after each item.
        Dim methods = Function(handNumId As Integer) Write(Item("工業的な手法", 1) & Item("動力成形", 3) & P("石膏で作った型に土を入れ、") & Item("鋳込み成形", 3) & P("土を水で溶いた原料を") &
            Item("手作りの手法", 1) & Item("ろくろ挽き", handNumId) & P("ろくろとは、回転する盤の上に粘土を置いて") & Item("手びねり", handNumId) & P("手だけで伸ばして成形する、"), numbering:=Numbering)
        ' Num 4 and num 3 share abstract definition 2, so the handmade items keep the same "%1."
        ' format. What the answer adds is a separate num instance for the second list.
        Dim answer = methods(4)
        Assert.True(Grade("2.6.2", methods(4), answer))
        Assert.False(Grade("2.6.2", methods(3), answer))
        ' A work without an item or a phrase fails; the paragraphs above the items may be unnumbered on both sides.
        Dim body = Item("工業的な手法", 1) & Item("動力成形", 3) & P("石膏で作った型に土を入れ、") & Item("鋳込み成形", 3) & P("土を水で溶いた原料を") &
            Item("手作りの手法", 1) & Item("ろくろ挽き", 4) & P("ろくろとは、回転する盤の上に粘土を置いて") & Item("手びねり", 4) & P("手だけで伸ばして成形する、")
        Assert.False(GradeUnlogged("2.6.2", Write(body.Replace("手びねり", "手捏ね"), numbering:=Numbering), answer))
        Assert.False(GradeUnlogged("2.6.2", Write(body.Replace("手だけで", "指で"), numbering:=Numbering), answer))
        ' Both headings become plain paragraphs and everything else keeps its numbering. The same
        ' document is used as work and answer.
        Dim plainHeads = Write(body.Replace(Item("工業的な手法", 1), P("工業的な手法")).Replace(Item("手作りの手法", 1), P("手作りの手法")), numbering:=Numbering)
        Assert.True(Grade("2.6.2", plainHeads, plainHeads))
    End Sub

    <Fact>
    Public Sub Verifier2_6_3()
        ' Both headings stay on bullet list 1, and only the four kinds take numId. So kinds(3)
        ' numbers them with "%1." and kinds(1) gives them ● bullets.
        Dim kinds = Function(numId As Integer) Write(Item("工業的な手法", 1) & Item("手作りの手法", 1) &
            String.Concat({"陶器", "炻器", "磁器", "半磁器"}.Select(Function(t) Item(t, numId))), numbering:=Numbering)
        Dim answer = kinds(3)
        Assert.True(Grade("2.6.3", kinds(3), answer))
        Assert.False(Grade("2.6.3", kinds(1), answer))
        ' A work without an item or a heading, or with unnumbered items, fails; unnumbered headings start no list.
        Dim items = String.Concat({"陶器", "炻器", "磁器", "半磁器"}.Select(Function(t) Item(t, 3)))
        ' Only the first of the four kinds is present.
        Assert.False(GradeUnlogged("2.6.3", Write(Item("工業的な手法", 1) & Item("手作りの手法", 1) & Item("陶器", 3), numbering:=Numbering), answer))
        ' The second heading is missing, while all four numbered kinds are present.
        Assert.False(GradeUnlogged("2.6.3", Write(Item("工業的な手法", 1) & items, numbering:=Numbering), answer))
        Assert.False(GradeUnlogged("2.6.3", Write(Item("工業的な手法", 1) & Item("手作りの手法", 1) & String.Concat({"陶器", "炻器", "磁器", "半磁器"}.Select(Function(t) P(t))), numbering:=Numbering), answer))
        Assert.True(Grade("2.6.3", Write(P("工業的な手法") & P("手作りの手法") & items, numbering:=Numbering), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_4()
        ' An aligned cell gets vertical centring in w:tcPr and horizontal centring on its
        ' paragraph. An unaligned cell keeps an empty w:tcPr and an empty w:pPr.
        Dim cell = Function(text As String, aligned As Boolean) "<w:tc><w:tcPr>" & If(aligned, "<w:vAlign w:val='center'/>", "") & "</w:tcPr>" & PP(text, If(aligned, "<w:jc w:val='center'/>", "")) & "</w:tc>"
        Dim table = Function(aligned As Boolean) Write("<w:tbl><w:tr>" & cell("鯛", aligned) & cell("刺身盛や宴会料理に使う。", aligned) & "</w:tr></w:tbl>")
        Dim answer = table(True)
        Assert.True(Grade("2.6.4", table(True), answer))
        Assert.False(Grade("2.6.4", table(False), answer))
        ' A vertical alignment on one side only fails; a cell paragraph without properties has no justification.
        Assert.False(GradeUnlogged("2.6.4", table(False), answer))
        ' The only cell is centred vertically but its paragraph has no w:pPr. Graded against
        ' itself, this expects a pass.
        Dim plain = Write("<w:tbl><w:tr><w:tc><w:tcPr><w:vAlign w:val='center'/></w:tcPr>" & P("刺身盛や宴会料理に使う。") & "</w:tc></w:tr></w:tbl>")
        Assert.True(Grade("2.6.4", plain, plain))
    End Sub

    <Fact>
    Public Sub Verifier2_6_5()
        ' Only the default spacing after varies: the answer has 160, the failing work 0. The
        ' heading 1 style, with its keepNext, outline level, theme fonts, colour and size, stays
        ' the same in both.
        Dim styles = Function(after As Integer) "<w:docDefaults><w:pPrDefault><w:pPr><w:spacing w:after='" & after & "' w:line='259' w:lineRule='auto'/></w:pPr></w:pPrDefault></w:docDefaults>" &
            "<w:style w:type='paragraph' w:default='1' w:styleId='a'><w:name w:val='Normal'/></w:style>" &
            "<w:style w:type='paragraph' w:styleId='1'><w:name w:val='heading 1'/><w:basedOn w:val='a'/><w:uiPriority w:val='9'/><w:pPr><w:keepNext/><w:outlineLvl w:val='0'/></w:pPr>" &
            "<w:rPr><w:rFonts w:asciiTheme='majorHAnsi' w:eastAsiaTheme='majorEastAsia' w:hAnsiTheme='majorHAnsi' w:cstheme='majorBidi'/><w:color w:val='2F5496' w:themeColor='accent1' w:themeShade='BF'/><w:sz w:val='32'/></w:rPr></w:style>"
        Dim answer = Write(P("a"), styles(160))
        Assert.True(Grade("2.6.5", Write(P("a"), styles(160)), answer))
        Assert.False(Grade("2.6.5", Write(P("a"), styles(0)), answer))
        ' A listed style without the answer's paragraph or run properties fails.
        Dim heading = styles(160)
        ' This removes only the heading style's w:pPr, which holds keepNext and the outline level.
        Assert.False(GradeUnlogged("2.6.5", Write(P("a"), heading.Replace("<w:pPr><w:keepNext/><w:outlineLvl w:val='0'/></w:pPr>", "")), answer))
        ' The docDefaults have no w:rPr, so IndexOf finds the heading style's run properties.
        ' Remove cuts from there to the end, including the style's end tag, which is then added
        ' back.
        Assert.False(GradeUnlogged("2.6.5", Write(P("a"), heading.Remove(heading.IndexOf("<w:rPr>")) & "</w:style>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_1()
        Dim answer = Write(P("ぶどうの品種"))
        Assert.True(Grade("2.7.1", Write(P("ぶどうの品種")), answer))
        ' The two documents differ only in how the first word of the sentence is written: kana in
        ' the answer, kanji in the failing work.
        Assert.False(Grade("2.7.1", Write(P("葡萄の品種")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_2()
        ' The first character is split into its own paragraph whose w:framePr makes a drop cap
        ' three lines high. The rest of the sentence follows as a plain paragraph.
        Dim answer = Write(PP("私", "<w:framePr w:dropCap='drop' w:lines='3' w:wrap='around' w:vAnchor='text' w:hAnchor='text'/>") & P("たちの暮らしとワイン"))
        Assert.True(Grade("2.7.2", Write(PP("私", "<w:framePr w:dropCap='drop' w:lines='3' w:wrap='around' w:vAnchor='text' w:hAnchor='text'/>") & P("たちの暮らしとワイン")), answer))
        Assert.False(Grade("2.7.2", Write(P("私たちの暮らしとワイン")), answer))
        ' A frame without the lines of a drop cap fails.
        Assert.False(GradeUnlogged("2.7.2", Write(PP("私", "<w:framePr w:wrap='around' w:vAnchor='text' w:hAnchor='text'/>") & P("たちの暮らしとワイン")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_3()
        ' The introduction gets an empty w:pPr, the two conditions get spacing, and the heading
        ' uses style 1, which ends the block being graded.
        Dim conditions = Function(spacing As String) Write(PP("おおまかには以下の条件を満たすとよいでしょう。", "") & PP("温度が一定であること", spacing) &
            PP("暗いこと", spacing) & PP("ワインの飲み頃", "<w:pStyle w:val='1'/>"))
        ' The answer sets a line spacing of 360 with the auto rule. The failing work gives the two
        ' conditions empty paragraph properties.
        Dim answer = conditions("<w:spacing w:line='360' w:lineRule='auto'/>")
        Assert.True(Grade("2.7.3", conditions("<w:spacing w:line='360' w:lineRule='auto'/>"), answer))
        Assert.False(Grade("2.7.3", conditions(""), answer))
        ' A paragraph without properties has no spacing; a work without a marker, or with an extra paragraph, fails.
        Dim plain = Write(P("おおまかには以下の条件を満たすとよいでしょう。") & P("暗いこと") & P("ワインの飲み頃"))
        Assert.True(Grade("2.7.3", plain, plain))
        ' The introduction paragraph before the conditions is missing here.
        Assert.False(GradeUnlogged("2.7.3", Write(P("暗いこと") & P("ワインの飲み頃")), plain))
        ' An empty paragraph is added between the condition and the heading.
        Assert.False(GradeUnlogged("2.7.3", Write(P("おおまかには以下の条件を満たすとよいでしょう。") & P("暗いこと") & P("") & P("ワインの飲み頃")), plain))
    End Sub

    <Fact>
    Public Sub Verifier2_7_4()
        ' Each contents entry is a hyperlink to the bookmark _Toc1 with history on. All entries
        ' share that anchor, so the entries are told apart by their text.
        Dim entry = Function(text As String) "<w:p><w:hyperlink w:anchor='_Toc1' w:history='1'><w:r><w:t>" & text & "</w:t></w:r></w:hyperlink></w:p>"
        Dim answer = Write(P("目次") & entry("ワインの歴史") & entry("ワインの飲み頃") & P("ワインの歴史"))
        Assert.True(Grade("2.7.4", Write(P("目次") & entry("ワインの歴史") & entry("ワインの飲み頃") & P("ワインの歴史")), answer))
        ' The second entry is missing, leaving a contents list with one entry.
        Assert.False(Grade("2.7.4", Write(P("目次") & entry("ワインの歴史") & P("ワインの歴史")), answer))
        ' A work without the contents heading fails.
        Assert.False(GradeUnlogged("2.7.4", Write(entry("ワインの歴史") & entry("ワインの飲み頃") & P("ワインの歴史")), answer))
    End Sub

End Class

''' <summary>Tasks 2.x that read the user's files or Word's registry values.</summary>
<Collection("UserSettings")>
Public Class Project2UserSettingsTests

    ''' <summary>An AutoCorrect list record: 00 00, the length, 00, then the text in UTF-16.</summary>
    Private Function Entry(text As String) As IEnumerable(Of Byte)
        ' A record is 4 header bytes then 2 bytes per UTF-16 code unit: Entry("ki") is 0,0,2,0 and
        ' 4 text bytes, 8 in all. The length is one byte, so CByte throws OverflowException for
        ' text longer than 255 characters.
        Return New Byte() {0, 0, CByte(text.Length), 0}.Concat(System.Text.Encoding.Unicode.GetBytes(text))
    End Function

    <Fact>
    Public Sub Verifier2_1_1()
        ' The file is the current user's real AutoCorrect list, so the xUnit collection keeps this
        ' class from running in parallel with other tests in the same collection.
        Dim acl As New FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Office", "MSO1033.acl"))
        ' The old contents are kept only if the file exists. Nothing marks the file as missing,
        ' and the Finally block deletes it.
        Dim saved = If(acl.Exists, File.ReadAllBytes(acl.FullName), Nothing)
        Dim document = Write(P("a"))
        Try
            acl.Directory.Create()
            ' The list pairs "ki" with the full name. The second write keeps "ki" but shortens the
            ' replacement to "キッズ", which the same document must fail.
            File.WriteAllBytes(acl.FullName, Entry("ki").Concat(Entry("キッズ幼稚園")).ToArray())
            Assert.True(Grade("2.1.1", document, document))
            File.WriteAllBytes(acl.FullName, Entry("ki").Concat(Entry("キッズ")).ToArray())
            Assert.False(Grade("2.1.1", document, document))
        Finally
            ' This runs even when an assertion fails. It removes the test file or writes back the
            ' exact bytes read before.
            If saved Is Nothing Then acl.Delete() Else File.WriteAllBytes(acl.FullName, saved)
        End Try
    End Sub

    <Fact>
    Public Sub Verifier2_5_2()
        ' These values are Word's formatting-mark options under the current user's registry key;
        ' each is set, graded and then restored.
        Dim marks = {"ShowTabs", "ShowSpaces", "ShowParaMarks", "ShowHiddenText", "ShowCondHyphens", "ShowAnchors", "ShowOptBreaks", "ShowAllFormatting"}
        Dim document = Write(P("a"))
        ' CreateSubKey opens the key for writing, or creates it if missing, so SetValue and
        ' DeleteValue work on it.
        Using options = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Word\Options")
            ' GetValue returns Nothing for an absent value. The array keeps the same index as
            ' marks so the restore loop can match them.
            Dim saved = marks.Select(Function(name) options.GetValue(name)).ToArray()
            Try
                For Each name In marks
                    ' Only ShowTabs and ShowAnchors are turned on; every other mark, including
                    ' ShowAllFormatting, is off for the passing case.
                    options.SetValue(name, If(name = "ShowTabs" OrElse name = "ShowAnchors", 1, 0))
                Next
                Assert.True(Grade("2.5.2", document, document))
                ' Turning on paragraph marks as well makes the same settings fail, so the grade
                ' expects exactly tabs and anchors.
                options.SetValue("ShowParaMarks", 1)
                Assert.False(Grade("2.5.2", document, document))
            Finally
                For i = 0 To marks.Length - 1
                    ' Values that did not exist before are deleted, and the False argument means
                    ' no exception if one is already gone. The rest get their old values back.
                    If saved(i) Is Nothing Then options.DeleteValue(marks(i), False) Else options.SetValue(marks(i), saved(i))
                Next
            End Try
        End Using
    End Sub

End Class
