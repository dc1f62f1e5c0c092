'Drives the started site (SITE_URL, set by start.sh) over HTTP as a browser would.
Public Class WebForm1Tests
    ''' <summary>
    ''' Joined to the site root taken from SITE_URL, so every request goes to the same WebForm1.aspx
    ''' page.
    ''' </summary>
    Private ReadOnly Site As New Uri(Environment.GetEnvironmentVariable("SITE_URL") & "/adnetaspvb1/WebForm1.aspx")
    Private ReadOnly Client As New HttpClient()

    'Opens the page and posts it back with these files ticked, the minimal type and an install path.
    Private Function Press(ParamArray ticked As String()) As String
        Dim page As String = Client.GetStringAsync(Site).Result
        Dim form As New Dictionary(Of String, String)
        ' Hidden fields are posted back HTML-decoded so the postback carries the page's own state;
        ' the pattern only matches inputs written in the order type, name, id, value.
        For Each hidden As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        For Each item As String In ticked
            ' Finds the control whose value attribute equals the file name and posts that value,
            ' as a ticked checkbox would.
            form(Regex.Match(page, "name=""([^""]*)"" value=""" & item & """").Groups(1).Value) = item
        Next
        form("PackageType") = "Minimal"
        form("CustomPath") = "c:\myapp"
        ' Posting the button's name and caption is what tells the page which button was pressed.
        form("Button1") = "Build Package"
        Return Client.PostAsync(Site, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    Private Function Status(page As String) As String
        ' Gives an empty string when no ResultStatus input with value before name is found.
        Return WebUtility.HtmlDecode(Regex.Match(page, "value=""([^""]*)"" name=""ResultStatus""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub PackagesTickedFilesWithScript()
        Dim page As String = Press("text2.txt", "Doc1.rtf")
        Assert.Equal("SUCCESS", Status(page))
        Dim link As String = Regex.Match(page, "id=""DownloadPackage"" href=""([^""]*)""").Groups(1).Value
        ' The link is resolved against the page address.
        Dim package As New ZipArchive(New MemoryStream(Client.GetByteArrayAsync(New Uri(Site, link)).Result))
        Dim names As New List(Of String)
        Dim script As New List(Of String)
        For Each entry As ZipArchiveEntry In package.Entries
            If entry.Name.EndsWith(".adx") Then
                ' Blank lines are dropped so Contains compares whole script lines.
                script.AddRange(New StreamReader(entry.Open()).ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
            Else
                names.Add(entry.Name)
            End If
        Next
        ' Order matters: entries must come out in the order the files were ticked.
        Assert.Equal({"text2.txt", "Doc1.rtf"}, names)
        Assert.Contains("0=1", script)
        Assert.Contains("203=c:\myapp", script)
        ' For a link ending pkg1.zip this checks that pkg1.tmp is gone from the temp folder.
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), Path.ChangeExtension(Path.GetFileName(link), ".tmp"))))
    End Sub

    <Fact>
    Public Sub ReportsNothingZippedWithoutLink()
        ' Nothing ticked.
        Dim page As String = Press()
        Assert.EndsWith(" More Info: <Nothing was zipped>", Status(page))
        Assert.DoesNotMatch("id=""DownloadPackage""[^>]*href", page)
    End Sub
End Class
