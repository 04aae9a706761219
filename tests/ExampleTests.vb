''' <summary>
''' Runs the example's command line end to end. The task 1.1.5 pair passes when the table keeps the
''' GridTable4 style and fails without it. An unknown task, a missing work file, or the backup
''' command on an unknown task each make Main return 1.
''' </summary>
Public Class ExampleTests

    <Fact>
    Public Sub GradesATaskOfTwoDocuments()
        Dim answer = Write("<w:tbl><w:tblPr><w:tblStyle w:val=""GridTable4""/></w:tblPr><w:tr><w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>")
        Dim done = Write("<w:tbl><w:tblPr><w:tblStyle w:val=""GridTable4""/></w:tblPr><w:tr><w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>")
        Dim notDone = Write("<w:tbl><w:tr><w:tc>" & P("a") & "</w:tc></w:tr></w:tbl>")
        Assert.True(Grade("1.1.5", done, answer))
        Assert.False(Grade("1.1.5", notDone, answer))
    End Sub

    <Fact>
    Public Sub SaysAnUnknownTaskOrAMissingFile()
        Dim answer = Write(P("a"))
        Assert.Equal(1, Example.Program.Main({"verify", "9.9.9", answer, answer}))
        Assert.Equal(1, Example.Program.Main({"verify", "1.1.5", "missing.docx", answer}))
        Assert.Equal(1, Example.Program.Main({"backup", "9.9.9"}))
    End Sub

End Class
