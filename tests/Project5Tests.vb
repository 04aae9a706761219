Imports DocumentFormat.OpenXml.Packaging

''' <summary>Tasks 5.x through the example: the done work passes, the work not done fails.</summary>
Public Class Project5Tests

    Private Const Page As String = "<w:p><w:r><w:br w:type=""page""/></w:r></w:p>"
    Private Const Title As String = "社会人向けビジネス研修のご案内"

    Private Function Pr(inner As String) As String
        Return "<w:pPr>" & inner & "</w:pPr>"
    End Function

    Private Function Sect(inner As String) As String
        Return Pr("<w:sectPr>" & inner & "</w:sectPr>")
    End Function

    Private Function NumPr() As String
        Return Pr("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>")
    End Function

    Private Const Numbering As String = "<w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0""><w:start w:val=""1""/>" &
        "<w:lvlText w:val=""%1.""/><w:pPr><w:ind w:left=""420"" w:hanging=""420""/></w:pPr></w:lvl></w:abstractNum>" &
        "<w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num>"

    ''' <summary>A one-row table: its properties, its cells and, where given, its grid.</summary>
    Private Function Tbl(pr As String, cells As String, Optional grid As String = "") As String
        Return "<w:tbl><w:tblPr>" & pr & "</w:tblPr>" & grid & "<w:tr>" & cells & "</w:tr></w:tbl>"
    End Function

    Private Function Tc(text As String, Optional pr As String = "") As String
        Return "<w:tc>" & pr & P(text) & "</w:tc>"
    End Function

    Private Function Grid(width As String) As String
        Return "<w:tblGrid><w:gridCol w:w=""" & width & """/></w:tblGrid>"
    End Function

    ''' <summary>A paragraph holding a drawing.</summary>
    Private Function Drw(inner As String) As String
        Return "<w:p><w:r><w:drawing>" & inner & "</w:drawing></w:r></w:p>"
    End Function

    Private Function Anchor(graphicData As String, Optional position As String = "") As String
        Return Drw("<wp:anchor>" & position & "<a:graphic><a:graphicData>" & graphicData & "</a:graphicData></a:graphic></wp:anchor>")
    End Function

    Private Function TextBox(inner As String) As String
        Return "<wps:wsp><wps:txbx><w:txbxContent>" & inner & "</w:txbxContent></wps:txbx></wps:wsp>"
    End Function

    ''' <summary>A picture named name, with the inside of its blip and its shape properties.</summary>
    Private Function Pic(name As String, Optional blip As String = "", Optional spPr As String = "") As String
        Return "<a:graphic><a:graphicData><pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name & """/></pic:nvPicPr>" &
            "<pic:blipFill><a:blip>" & blip & "</a:blip></pic:blipFill>" & spPr & "</pic:pic></a:graphicData></a:graphic>"
    End Function

    ''' <summary>A block content control holding the paragraphs.</summary>
    Private Function Sdt(inner As String) As String
        Return "<w:sdt><w:sdtContent>" & inner & "</w:sdtContent></w:sdt>"
    End Function

    ''' <summary>A paragraph with a text box that holds a content control of the alias.</summary>
    Private Function AliasBox([alias] As String, Optional rPr As String = "") As String
        Return "<w:p><w:r><w:pict><v:shape><v:textbox><w:txbxContent><w:sdt><w:sdtPr>" & rPr & "<w:alias w:val=""" & [alias] & """/></w:sdtPr>" &
            "<w:sdtContent>" & P([alias]) & "</w:sdtContent></w:sdt></w:txbxContent></v:textbox></v:shape></w:pict></w:r></w:p>"
    End Function

    ''' <summary>The rPr of a run with a w14 shadow of the blur and a w14 outline.</summary>
    Private Function Effects(blur As String, Optional color As String = "") As String
        Return "<w:rPr>" & color & "<w14:shadow w14:blurRad=""" & blur & """/><w14:textOutline w14:w=""9525"" w14:cap=""flat"" w14:cmpd=""sng"" w14:algn=""ctr"">" &
            "<w14:solidFill><w14:srgbClr w14:val=""FF0000""/></w14:solidFill></w14:textOutline></w:rPr>"
    End Function

    ''' <summary>Adds a part of type T holding the xml to the document.</summary>
    Private Function AddPart(Of T As {OpenXmlPart, IFixedContentTypePart})(path As String, xml As String) As String
        Using document = WordprocessingDocument.Open(path, True)
            Using writer As New StreamWriter(document.MainDocumentPart.AddNewPart(Of T)().GetStream())
                writer.Write(xml)
            End Using
        End Using
        Return path
    End Function

    <Fact>
    Public Sub Task5_1_1()
        Dim box = Sdt(AliasBox("要約", "<w:rPr><w:color w:val=""FF0000""/></w:rPr>")) & P(Title) & P("日時")
        Assert.True(Grade("5.1.1", Write(box), Write(box)))
        Assert.False(Grade("5.1.1", Write(P(Title) & P("日時")), Write(box)))
    End Sub

    <Fact>
    Public Sub Task5_1_2()
        Dim done = "<w:p>" & Pr(Effects("38100")) & "<w:r>" & Effects("38100") & "<w:t>" & Title & "</w:t></w:r></w:p>" & P("日時")
        Dim answer = Write(done)
        Assert.True(Grade("5.1.2", Write(done), answer))
        Assert.False(Grade("5.1.2", Write(done.Replace("38100", "50800")), answer))
    End Sub

    <Fact>
    Public Sub Task5_1_3()
        Dim range = P("ビジネスマナー", NumPr()) & P("MS Office（応用）", NumPr())
        Dim done = P("概要", Sect("<w:docGrid w:type=""lines"" w:linePitch=""360""/>")) & range &
            P("", Sect("<w:cols w:num=""2"" w:space=""425"" w:sep=""1""/>")) & P("会場")
        Assert.True(Grade("5.1.3", Write(done), Write(done)))
        Assert.False(Grade("5.1.3", Write(P("概要") & range & P("") & P("会場")), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_2_1()
        Dim answer = Write(P("a") & "<w:sectPr><w:pgMar w:top=""1440"" w:bottom=""1440""/></w:sectPr>")
        Assert.True(Grade("5.2.1", Write(P("a") & "<w:sectPr><w:pgMar w:top=""1440"" w:bottom=""1440""/></w:sectPr>"), answer))
        Assert.False(Grade("5.2.1", Write(P("a") & "<w:sectPr><w:pgMar w:top=""1985"" w:bottom=""1440""/></w:sectPr>"), answer))
    End Sub

    <Fact>
    Public Sub Task5_2_2()
        Dim grain = "<a:extLst><a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect>" &
            "<a14:artisticFilmGrain/></a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst>"
        Dim answer = Write(Drw("<wp:inline><wp:docPr id=""1"" name=""img_02.jpg""/>" & Pic("img_02.jpg", grain) & "</wp:inline>"))
        Assert.True(Grade("5.2.2", Write(Drw("<wp:inline><wp:docPr id=""1"" name=""img_02.jpg""/>" & Pic("img_02.jpg", grain) & "</wp:inline>")), answer))
        Assert.False(Grade("5.2.2", Write(Drw("<wp:inline><wp:docPr id=""1"" name=""img_02.jpg""/>" & Pic("img_02.jpg") & "</wp:inline>")), answer))
    End Sub

    <Fact>
    Public Sub Task5_2_3()
        Dim group = Anchor("<wpg:wgp><wpg:grpSpPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""3000"" cy=""900""/></a:xfrm></wpg:grpSpPr>" &
            TextBox(P("4月1日オープン") & Sdt(P("東京都港区"))) & "</wpg:wgp>",
            "<wp:positionH relativeFrom=""margin""><wp:align>center</wp:align></wp:positionH>")
        Assert.True(Grade("5.2.3", Write(P("a") & Page & group), Write(P("a") & Page & group)))
        Assert.False(Grade("5.2.3", Write(P("a") & group & Page), Write(P("a") & Page & group)))
    End Sub

    <Fact>
    Public Sub Task5_2_4()
        Dim link = "<w:p><w:hyperlink r:id=""rIdLink""><w:r><w:t>グラッチェ・イタリア―ノ</w:t></w:r></w:hyperlink></w:p>" & P("grazie-italiano.com")
        Dim answer = Write(link, hyperlinks:={"rIdLink http://grazie-italiano.com/"})
        Assert.True(Grade("5.2.4", Write(link, hyperlinks:={"rIdLink http://grazie-italiano.com/"}), answer))
        Assert.False(Grade("5.2.4", Write(P("グラッチェ・イタリア―ノ") & P("grazie-italiano.com")), answer))
    End Sub

    <Fact>
    Public Sub Task5_2_5()
        Dim text = P("美味しいワインを手ごろな値段で楽しんでいただけるレストランです")
        Dim done = Anchor(TextBox(text & Drw("<wp:inline>" & Pic("フィットチーネ_bp.jpg") & "</wp:inline>")))
        Assert.True(Grade("5.2.5", Write(done), Write(done)))
        Assert.False(Grade("5.2.5", Write(Anchor(TextBox(text))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_1()
        Dim done = Tbl("<w:tblCaption w:val=""6つの基礎食品群""/><w:tblDescription w:val=""食品の分類""/>", Tc("赤色群"))
        Assert.True(Grade("5.3.1", Write(done), Write(done)))
        Assert.False(Grade("5.3.1", Write(Tbl("<w:tblCaption w:val=""6つの基礎食品群""/>", Tc("赤色群"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_2()
        Dim done = Tbl("<w:jc w:val=""center""/>", Tc("赤色群"), Grid("2000"))
        Assert.True(Grade("5.3.2", Write(done), Write(done)))
        Assert.False(Grade("5.3.2", Write(Tbl("", Tc("赤色群"), Grid("2000"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_3()
        Dim look = "<w:tblLook w:noHBand=""0"" w:noVBand=""1""/>"
        Dim done = Tbl("<w:tblStyle w:val=""GridTable4""/>" & look, Tc("主婦、一般事務、技術者"))
        Assert.True(Grade("5.3.3", Write(done), Write(done)))
        Assert.False(Grade("5.3.3", Write(Tbl("<w:tblStyle w:val=""TableGrid""/>" & look, Tc("主婦、一般事務、技術者"))), Write(done)))
    End Sub

    <Fact>
    Public Sub Task5_3_4()
        Dim text = "標準体重×カロリー値＝一日に必要なカロリー"
        Dim done = P("計算式") & P(text, Pr("<w:jc w:val=""center""/><w:rPr><w:b/><w:sz w:val=""24""/></w:rPr>")) & P("例")
        Assert.True(Grade("5.3.4", Write(done), Write(done)))
        Assert.False(Grade("5.3.4", Write(P("計算式") & P(text) & P("例")), Write(done)))
    End Sub

End Class
