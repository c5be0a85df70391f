''' <summary>
''' xUnit tests drive Form1 and the module routines against a throwaway site that NewSite builds in
''' a temp folder. NewSite writes a three-item RSS feed and an INI file, then points the shared
''' iniPath and BASEURL at them. Several tests skip the form and assign the shared variables
''' (URLNumberOption, SearchStr, NewStr, HTMLFile and others) directly before calling GetWebText or
''' AddHTMLCode. Because of this, each test depends on the assignments made just before its call.
''' </summary>
Public Class Module1Tests

    Const TaggedPage As String = "<html>" & vbLf & "<news>" & vbLf & "old" & vbLf & "</news>" & vbLf & "<lastupdatetime>" & vbLf & "</lastupdatetime>" & vbLf & "</html>" & vbLf
    Const Feed As String = "<?xml version=""1.0""?><rss version=""2.0""><channel><title>Test Channel</title><description>About &amp; us</description>" &
        "<item><title>First &amp; one</title><link>http://example.com/1</link><description>Desc one &amp; more</description><pubDate>01 Jan 2026</pubDate></item>" &
        "<item><title>Second</title><link>ftp://example.com/2</link><description>Desc two</description><pubDate>02 Jan 2026</pubDate></item>" &
        "<item><title>Third</title><link>http://example.com/3</link><description>Desc three</description><pubDate>03 Jan 2026</pubDate></item>" &
        "</channel></rss>"

    ' A temp folder holding rss.xml and autwebup.ini (iniPath), where {dir} and {feed} in ini stand for the folder and the feed's URL.
    Private Function NewSite(ByVal ini As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "rss.xml"), Feed)
        ' A file URI makes the local feed load through the same URL path a web feed would take.
        BASEURL = New Uri(Path.Combine(dir, "rss.xml")).AbsoluteUri
        iniPath = Path.Combine(dir, "autwebup.ini")
        ' "|" lets each INI be written on one line, becoming LF line breaks here.
        File.WriteAllText(iniPath, ini.Replace("{dir}", dir).Replace("{feed}", BASEURL).Replace("|", vbLf))
        Return dir
    End Function

    <Fact>
    Public Sub AutoUpdateStartFillsTaggedPagesAndCloses()
        ' Section 1 has no Active key, yet the test expects Main to leave it "True".
        Dim dir As String = NewSite("[Settings]|Number=1|[1]|URL={feed}|Folder={dir}|Tag=<news>|")
        Dim plain As String = "<html>" & vbLf & "plain" & vbLf & "</html>" & vbLf
        File.WriteAllText(Path.Combine(dir, "a.html"), TaggedPage)
        ' b.htm has no tag, so it must come back byte-for-byte unchanged.
        File.WriteAllText(Path.Combine(dir, "b.htm"), plain)
        Try
            Module1.Main(New String() {"-autoupdate"})
        Finally
            ' Reset in Finally so later tests that show Form1 don't auto-update and close it.
            AutoStartUpdate = False
        End Try
        Assert.Equal("True", ReadINI.sGetINI(iniPath, "1", "Active", ""))
        Dim page As String = File.ReadAllText(Path.Combine(dir, "a.html"))
        Assert.Contains("<a target=""_blank"" href=""http://example.com/1"">First &amp; one</a>", page)
        Assert.Contains("<h4>Last Updated ", page)
        Assert.Equal(plain, File.ReadAllText(Path.Combine(dir, "b.htm")))
    End Sub

    <Fact>
    Public Sub UpdateNowUpdatesOnlyCheckedFeeds()
        ' Feed 2 points at a file that is never written, so its folder must only stay intact
        ' because it is unchecked.
        Dim dir As String = NewSite("[Settings]|Number=2|[1]|Active=True|URL={feed}|Folder={dir}/one|Tag=<news>|[2]|Active=True|URL={dir}/two.xml|Folder={dir}/two|Tag=<news>|")
        For Each site As String In New String() {"one", "two"}
            Directory.CreateDirectory(Path.Combine(dir, site))
            File.WriteAllText(Path.Combine(dir, site, "index.html"), TaggedPage)
        Next
        Using form As New Form1
            form.Show()
            Assert.Equal("autwebup - Shareware", form.Text)
            ' Unchecking index 1 raises ItemCheck, which writes Active=False to section "2".
            form.lstFeeds.SetItemChecked(1, False)
            form.btnUpdate.PerformClick()
            Assert.StartsWith("Update finished", form.lblStatus.Text)
        End Using
        Assert.Equal("False", ReadINI.sGetINI(iniPath, "2", "Active", ""))
        Assert.Contains("example.com/1", File.ReadAllText(Path.Combine(dir, "one", "index.html")))
        Assert.Equal(TaggedPage, File.ReadAllText(Path.Combine(dir, "two", "index.html")))
    End Sub

    <Fact>
    Public Sub FeedOptionsShapeTheItems()
        ' GetWebText reads Bullets and ExtraLine from the section named by URLNumberOption.
        NewSite("[1]|Bullets=False|ExtraLine=False|[2]|Bullets=True|ExtraLine=True|")
        URLNumberOption = 1 : LinkCount = 0 : IncludeDesc = False : IncludeDate = False : AddHeadders = False
        Dim plain As String = GetWebText()
        ' LinkCount 2 cuts the list after the second item, while LinkCount 0 above keeps all
        ' three.
        URLNumberOption = 2 : LinkCount = 2 : IncludeDesc = True : IncludeDate = True : AddHeadders = True
        Dim full As String = GetWebText()
        Assert.Contains(">First &amp; one</a><br>", plain)
        Assert.Contains(vbLf & "Second<br>", plain)
        Assert.Contains("Third", plain)
        ' Each fragment appears only with the options on: description after a break, date, header
        ' title, bullet, extra blank line.
        For Each shown As String In New String() {"<br>" & vbCrLf & "Desc one", "02 Jan 2026", "<title>Test Channel</title>", "&#149;&nbsp;", "<br><br>"}
            Assert.DoesNotContain(shown, plain)
            Assert.Contains(shown, full)
        Next
        Assert.DoesNotContain("Third", full)
        Assert.Contains(">About &amp; us</p>", full)
        Assert.Contains("Desc one &amp; more<br>", full)
        Assert.EndsWith("</body></html>" & vbCrLf, full)
    End Sub

    <Fact>
    Public Sub UnreadableFeedAndUnclosedTagAreReported()
        Dim dir As String = NewSite("")
        ' The existing line count lets the assertion detect that a new entry was appended.
        Dim log As String = Path.Combine(Application.StartupPath, "Error.log")
        Dim logged As Integer = If(File.Exists(log), File.ReadAllLines(log).Length, 0)
        BASEURL = New Uri(Path.Combine(dir, "missing.xml")).AbsoluteUri
        AddHeadders = False
        Assert.Equal("No Information" & vbCrLf, GetWebText())
        Assert.True(File.ReadAllLines(log).Length > logged)

        ' The opening tag has no closing </news>, so AddHTMLCode returns False and the file stays
        ' as written.
        Dim page As String = "<html>" & vbLf & "<news>" & vbLf & "old" & vbLf & "</html>" & vbLf
        HTMLFile = Path.Combine(dir, "open.html")
        File.WriteAllText(HTMLFile, page)
        SearchStr = "<news>" : NewStr = "new<br>" & vbCrLf
        Assert.False(AddHTMLCode(Len(NewStr)))
        Assert.Equal(page, File.ReadAllText(HTMLFile))
    End Sub

    <Fact>
    Public Sub UpdatesKeepTheLinesAroundTheTagBlock()
        HTMLFile = Path.Combine(NewSite(""), "page.html")
        File.WriteAllText(HTMLFile, "<html>" & vbLf & "<body>" & vbLf & "<news>" & vbLf & "old" & vbLf & "</news>" & vbLf & "<p>end</p>" & vbLf & "</html>" & vbLf)
        SearchStr = "<news>" : NewStr = "new<br>" & vbCrLf
        Dim counts As New List(Of Integer)
        ' A second run with the same text must give the same line count, so the block between tags
        ' is replaced rather than added to.
        For run As Integer = 1 To 2
            Assert.True(AddHTMLCode(Len(NewStr)))
            Dim lines As String() = File.ReadAllLines(HTMLFile)
            Assert.Equal("</html>", lines(lines.Length - 1))
            counts.Add(lines.Length)
        Next
        Assert.Equal(counts(0), counts(1))
    End Sub

End Class
