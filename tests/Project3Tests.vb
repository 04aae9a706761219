Imports DocumentFormat.OpenXml.Packaging

''' <summary>The tasks of project 3: each class passes on work where the task is done and fails where it is not.</summary>
Public Class Project3Tests

    Private Const Pic As String = "http://schemas.openxmlformats.org/drawingml/2006/picture"
    Private Const Wps As String = "http://schemas.microsoft.com/office/word/2010/wordprocessingShape"

    ''' <summary>A paragraph of the given parts (properties, runs).</summary>
    Friend Shared Function Para(ParamArray parts As String()) As String
        Return "<w:p>" & String.Concat(parts) & "</w:p>"
    End Function

    ''' <summary>A run of the text, with run properties where some are given.</summary>
    Friend Shared Function R(text As String, Optional rPr As String = "") As String
        Return "<w:r>" & If(rPr = "", "", "<w:rPr>" & rPr & "</w:rPr>") & "<w:t xml:space=""preserve"">" & text & "</w:t></w:r>"
    End Function

    ''' <summary>A table: head is what comes before the rows (tblPr, tblGrid); each row is the inside of w:tr.</summary>
    Private Shared Function Tbl(head As String, ParamArray rows As String()) As String
        Return "<w:tbl>" & head & String.Concat(rows.Select(Function(row) "<w:tr>" & row & "</w:tr>")) & "</w:tbl>"
    End Function

    Private Shared Function Cell(text As String, Optional tcPr As String = "") As String
        Return "<w:tc>" & If(tcPr = "", "", "<w:tcPr>" & tcPr & "</w:tcPr>") & P(text) & "</w:tc>"
    End Function

    ''' <summary>A run holding a drawing: anchored by pos (positionH, positionV, extent, wrap) or inline.</summary>
    Friend Shared Function Drawing(data As String, Optional uri As String = Pic, Optional name As String = "図 1", Optional pos As String = Nothing) As String
        Dim kind = If(pos Is Nothing, "inline", "anchor")
        Return "<w:r><w:drawing><wp:" & kind & ">" & If(pos, "<wp:extent cx=""9"" cy=""9""/>") & "<wp:docPr id=""1"" name=""" & name &
            """/><a:graphic><a:graphicData uri=""" & uri & """>" & data & "</a:graphicData></a:graphic></wp:" & kind & "></w:drawing></w:r>"
    End Function

    ''' <summary>A picture with an image effect of its blip and its shape properties.</summary>
    Private Shared Function Picture(name As String, Optional effect As String = "", Optional spPr As String = "") As String
        Return "<pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name & """/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip><a:extLst>" &
            "<a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect>" & effect &
            "</a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst></a:blip></pic:blipFill><pic:spPr>" & spPr & "</pic:spPr></pic:pic>"
    End Function

    ''' <summary>A shape with its shape properties and, where given, the paragraphs of its text box.</summary>
    Friend Shared Function Shape(spPr As String, Optional text As String = Nothing) As String
        Return "<wps:wsp><wps:spPr>" & spPr & "</wps:spPr>" & If(text Is Nothing, "", "<wps:txbx><w:txbxContent>" & text & "</w:txbxContent></wps:txbx>") & "<wps:bodyPr/></wps:wsp>"
    End Function

    ''' <summary>Adds a part of the given XML to the main part (or the package) of the written file.</summary>
    Friend Shared Function AddPart(Of T As {OpenXmlPart, IFixedContentTypePart})(path As String, xml As String, Optional toPackage As Boolean = False) As String
        Using document = WordprocessingDocument.Open(path, True)
            Dim part As OpenXmlPart = If(toPackage, document.AddNewPart(Of T)(), document.MainDocumentPart.AddNewPart(Of T)())
            Using writer As New StreamWriter(part.GetStream())
                writer.Write(xml)
            End Using
        End Using
        Return path
    End Function

    ''' <summary>A document with a SmartArt diagram whose shapes hold the texts, after the body given.</summary>
    Private Shared Function Diagram(body As String, ParamArray texts As String()) As String
        Return AddPart(Of DiagramPersistLayoutPart)(Write(body), "<dsp:drawing xmlns:dsp=""http://schemas.microsoft.com/office/drawing/2008/diagram"" " & Ns & "><dsp:spTree>" &
            String.Concat(texts.Select(Function(t) "<dsp:sp><dsp:txBody><a:p><a:r><a:t>" & t & "</a:t></a:r></a:p></dsp:txBody></dsp:sp>")) & "</dsp:spTree></dsp:drawing>")
    End Function

    <Fact>
    Public Sub Task3_1_1()
        Dim answer = Diagram(P("a"), "捕獲", "食事")
        Assert.True(Grade("3.1.1", Diagram(P("a"), "捕獲", "食事"), answer))
        Assert.False(Grade("3.1.1", Diagram(P("a"), "捕獲", "テキスト"), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_2()
        Dim done = "<w:b/><w:u w:val=""double"" w:color=""FF0000""/>"
        Dim answer = Write(Para(R("プライベートエリア", done)) & Para(R("ハンティングエリア", done)))
        Assert.True(Grade("3.1.2", Write(Para(R("プライベートエリア", done)) & Para(R("ハンティングエリア", done))), answer))
        Assert.False(Grade("3.1.2", Write(Para(R("プライベートエリア", done)) & Para(R("ハンティングエリア", "<w:b/><w:u w:val=""single""/>"))), answer))
    End Sub

    ''' <summary>The text between a continuous section break and a two-column one.</summary>
    Private Shared Function Columns(cols As String) As String
        Return Write(P("", "<w:pPr><w:sectPr><w:type w:val=""continuous""/><w:docGrid w:type=""lines"" w:linePitch=""360""/></w:sectPr></w:pPr>") &
            P("目は暗いところで膨らみます。") & P("", "<w:pPr><w:sectPr><w:type w:val=""continuous""/>" & cols & "</w:sectPr></w:pPr>") & P("b"))
    End Function

    <Fact>
    Public Sub Task3_1_3()
        Dim answer = Columns("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>")
        Assert.True(Grade("3.1.3", Columns("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>"), answer))
        Assert.False(Grade("3.1.3", Columns("<w:cols w:num=""2"" w:space=""425""/>"), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_4()
        Const Cat = "猫が人間に飼われるようになったのは、石器時代後期からといわれています。"
        Dim spacing = "<w:pPr><w:spacing w:line=""360"" w:lineRule=""auto""/></w:pPr>"
        Dim answer = Write(P("a") & P(Cat, spacing) & P("b"))
        Assert.True(Grade("3.1.4", Write(P("a") & P(Cat, spacing) & P("b")), answer))
        Assert.False(Grade("3.1.4", Write(P("a") & P(Cat) & P("b")), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_5()
        Dim grid = Function(w As Integer) Write(Tbl("<w:tblGrid><w:gridCol w:w=""" & w & """/><w:gridCol w:w=""3000""/></w:tblGrid>", Cell("a") & Cell("b")))
        Dim answer = grid(2000)
        Assert.True(Grade("3.1.5", grid(2020), answer))
        Assert.False(Grade("3.1.5", grid(2500), answer))
    End Sub

    <Fact>
    Public Sub Task3_1_6()
        Dim done = "<w:b/><w:color w:val=""385623"" w:themeColor=""accent6"" w:themeShade=""80""/><w:em w:val=""dot""/>"
        Dim answer = Write(Para(R("猫は"), R("18時間くらい", done), R("眠ります。")))
        Assert.True(Grade("3.1.6", Write(Para(R("猫は"), R("18時間くらい", done), R("眠ります。"))), answer))
        Assert.False(Grade("3.1.6", Write(Para(R("猫は"), R("18時間くらい", "<w:b/>"), R("眠ります。"))), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_1()
        Dim removal = Function(marks As String) Write(Para(Drawing(Picture("Picture 2",
            "<a14:backgroundRemoval t=""9892"" b=""89892"" l=""10000"" r=""92830"">" & marks & "</a14:backgroundRemoval>"))))
        Dim answer = removal("")
        Assert.True(Grade("3.2.1", removal("<a14:foregroundMark x1=""40000"" y1=""60000"" x2=""45000"" y2=""70000""/>"), answer))
        Assert.False(Grade("3.2.1", removal("<a14:foregroundMark x1=""40000"" y1=""60000"" x2=""5000"" y2=""5000""/>"), answer))
        Assert.False(Grade("3.2.1", Write(Para(Drawing(Picture("Picture 2")))), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_2()
        Dim answer = Write(Para(Drawing(Picture("Picture 26", "<a14:artisticMarker/>"))))
        Assert.True(Grade("3.2.2", Write(Para(Drawing(Picture("Picture 26", "<a14:artisticMarker/>")))), answer))
        Assert.False(Grade("3.2.2", Write(Para(Drawing(Picture("Picture 26")))), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_3()
        Dim note = "<w:footnote w:id=""1""><w:p><w:r><w:rPr><w:rStyle w:val=""a3""/></w:rPr><w:footnoteRef/></w:r>" & R("トマトを裏ごししたもの") & "</w:p></w:footnote>"
        Dim done = Function() Write(Para(R("原料は瓶詰めのホールトマト"), "<w:r><w:rPr><w:rStyle w:val=""a3""/></w:rPr><w:footnoteReference w:id=""1""/></w:r>") &
            P("塩を加えて調味したものです。") & P("栄養素"), footnotes:=note)
        Dim answer = done()
        Assert.True(Grade("3.2.3", done(), answer))
        Assert.False(Grade("3.2.3", Write(P("原料は瓶詰めのホールトマト＊") & P("塩を加えて調味したものです。") & P("栄養素") & P("＊トマトを裏ごししたもの")), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_4()
        Dim answer = Write(P("©2016 野菜研究所"))
        Assert.True(Grade("3.2.4", Write(P("©2016 野菜研究所")), answer))
        Assert.False(Grade("3.2.4", Write(P("(c)2016 野菜研究所")), answer))
    End Sub

    <Fact>
    Public Sub Task3_2_5()
        Dim header = Para("<w:pPr><w:pStyle w:val=""a4""/><w:jc w:val=""right""/></w:pPr>", R("野菜研究所 ", "<w:color w:val=""FF0000""/>"),
            "<w:sdt><w:sdtPr><w:rPr><w:color w:val=""4472C4"" w:themeColor=""accent1""/></w:rPr><w:alias w:val=""タイトル""/></w:sdtPr><w:sdtContent>" & R("トマト") & "</w:sdtContent></w:sdt>")
        Dim answer = Write(P("a"), header:=header)
        Assert.True(Grade("3.2.5", Write(P("a"), header:=header), answer))
        Assert.False(Grade("3.2.5", Write(P("a"), footer:=header), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_1()
        Dim table = Tbl("<w:tblPr><w:jc w:val=""center""/></w:tblPr>", "<w:trPr/>" & Cell("日本の文化遺産"))
        Dim doc = Function(rPr As String) Write(P("世界遺産", "<w:pPr><w:pStyle w:val=""1""/></w:pPr>") & Para("<w:pPr><w:jc w:val=""right""/></w:pPr>", R("2016年12月現在", rPr)) & table)
        Dim answer = doc("<w:i/>")
        Assert.True(Grade("3.3.1", doc("<w:i/>"), answer))
        Assert.False(Grade("3.3.1", doc("<w:b/>"), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_2()
        Dim head = Cell("世界遺産の種類", "<w:gridSpan w:val=""2""/><w:vAlign w:val=""center""/>")
        Dim answer = Write(Tbl("", head, Cell("文化遺産") & Cell("自然遺産")))
        Assert.True(Grade("3.3.2", Write(Tbl("", head, Cell("文化遺産") & Cell("自然遺産"))), answer))
        Assert.False(Grade("3.3.2", Write(Tbl("", Cell("世界遺産の種類") & Cell(""), Cell("文化遺産") & Cell("自然遺産"))), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_3()
        Dim doc = Function(rows As String()) Write(Tbl("", Cell("世界遺産の種類")) & Tbl("", rows))
        Dim answer = doc({Cell("日本の自然遺産"), Cell("屋久島"), Cell("白神山地")})
        Assert.True(Grade("3.3.3", doc({Cell("日本の自然遺産"), Cell("屋久島"), Cell("白神山地")}), answer))
        Assert.False(Grade("3.3.3", doc({Cell("日本の自然遺産"), Cell("屋久島")}), answer))
    End Sub

    <Fact>
    Public Sub Task3_3_4()
        Dim doc = Function(spPr As String) Write(P("a") & Para("<w:pPr><w:jc w:val=""center""/></w:pPr>", Drawing(Picture("図 2", spPr:=spPr))))
        Dim effects = "<a:effectLst><a:softEdge rad=""63500""/></a:effectLst><a:scene3d><a:camera prst=""orthographicFront""/><a:lightRig rig=""threePt"" dir=""t""/></a:scene3d><a:sp3d/>"
        Dim answer = doc(effects)
        Assert.True(Grade("3.3.4", doc(effects), answer))
        Assert.False(Grade("3.3.4", doc(""), answer))
    End Sub

End Class

''' <summary>The tasks of project 3 that read the user's files: they run one at a time.</summary>
<Collection("UserSettings")>
Public Class Project3UserSettingsTests

End Class
