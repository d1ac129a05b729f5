' Starts a copy of the built site with ./serve, on its own port and its own albums, for the tests.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Per-fixture temporary folder that holds the copied site, its config and its album files;
    ''' Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = Directory.CreateTempSubdirectory().FullName
    Public ReadOnly Client As New HttpClient
    Private ReadOnly server As Process

    Public Sub New()
        ' Climbs parent folders from the test binaries until it reaches the folder that holds the
        ' serve script, which also holds src.
        Dim root = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "serve"))
            root = Path.GetDirectoryName(root)
        Loop
        For Each part In {"bin", "streaming"}
            FileIO.FileSystem.CopyDirectory(Path.Combine(root, "src", part), Path.Combine(Dir, part))
        Next
        File.Copy(Path.Combine(root, "src", "web.config"), Path.Combine(Dir, "web.config"))
        Directory.CreateDirectory(Path.Combine(Dir, "config"))
        ' Array order sets the playlist indexes 0, 1 and 2, and the first description is long
        ' enough to be cut on the neighbour links.
        Dim albums = <MusicList>
                         <music><title>Opening</title><release>2001</release><composer>First Hand</composer>
                             <desc>A long description that runs past the cut</desc><path>one</path><cover>front.jpg</cover></music>
                         <music><title>Night &amp; Day</title><release>2002</release><composer>A. Composer</composer>
                             <desc>Middle album</desc><path>two</path><cover>cover.jpg</cover></music>
                         <music><title>Closing</title><release>2003</release><composer>Last Hand</composer>
                             <desc>Short</desc><path>three</path><cover>c.jpg</cover></music>
                     </MusicList>
        albums.Save(Path.Combine(Dir, "config", "music.xml"))
        ' Empty files are enough because the tests check only listings and served paths: non-audio
        ' files, an upper-case extension, a nested folder and album one's mp3 subfolder.
        For Each name In {"one/front.jpg", "one/disc.flac", "one/mp3/disc.mp3", "two/cover.jpg", "two/one.mp3", "two/two.m4a",
                          "two/three.ogg", "two/four.wav", "two/FIVE.FLAC", "two/disc2/six.mp3", "two/notes.txt", "three/c.jpg", "three/readme.txt"}
            Dim file = Path.Combine(Dir, "access_res_music", name)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "")
        Next
        ' Binding to port 0 makes the OS pick a free port, and stopping the listener releases it
        ' so the server can take it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The trailing slash makes play.aspx resolve under /streaming/a/ and
        ' ../../access_res_music resolve at the site root.
        Client.BaseAddress = New Uri($"http://127.0.0.1:{port}/streaming/a/")
        server = Process.Start(Path.Combine(root, "serve"), {Dir, port.ToString})
        ' Polls once a second for up to three minutes; failed connections surface from .Result as
        ' AggregateException and are ignored.
        Dim deadline = Date.Now.AddMinutes(3)
        Do
            Threading.Thread.Sleep(1000)
            Try
                If Client.GetAsync("play.aspx").Result.IsSuccessStatusCode Then Exit Do
            Catch ex As AggregateException
            End Try
        Loop Until Date.Now > deadline
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends kill with the process id, then waits for both the kill command and the server to
        ' exit before the folder is deleted.
        Process.Start("kill", server.Id.ToString).WaitForExit()
        server.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' As a class fixture, one Site is built for all tests in this class and disposed after they
''' finish.
''' </summary>
Public Class PlayPageTests
    Implements IClassFixture(Of Site)

    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    Private Function Page(query As String) As String
        Dim response = site.Client.GetAsync("play.aspx" & query).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Tracks(html As String) As List(Of String)
        ' Takes the playlist array's body and turns each entry into "title=path" in page order; a
        ' missing match gives an empty list.
        Dim list = Regex.Match(html, "var playlist = \[(.*)\];").Groups(1).Value
        Return Regex.Matches(list, "\{ title:""([^""]*)"",mp3:""([^""]*)"",\}").Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value).ToList()
    End Function

    Private Sub AssertLoads(url As String)
        Assert.Equal(HttpStatusCode.OK, site.Client.GetAsync(url).Result.StatusCode)
    End Sub

    <Fact>
    Public Sub AlbumPageShowsItsDetailsAndDownloadLink()
        Dim html = Page("?playlist=1")
        ' The &amp; in the XML literal is stored as a plain &, so the heading carries it
        ' unescaped.
        Assert.Contains("<h1>Night & Day</h1>", html)
        Assert.Contains("A. Composer", html)
        Assert.Contains("2002", html)
        Assert.Contains("Middle album", html)
        Assert.Contains("src=""../../access_res_music/two/cover.jpg""", html)
        ' The link URL-encodes every field, so & becomes %26 and spaces become +.
        Assert.Contains("href=""download.aspx?dl_dpath=.%2faccess_res_music%2f&dl_vpath=two&dl_dn=Night+%26+Day&dl_cps=A.+Composer&dls=n""", html)
        ' The notice stays hidden because album two has no mp3 subfolder.
        Assert.Contains("style=""display:none""", html)
    End Sub

    <Fact>
    Public Sub PlaylistHoldsExactlyTheAudioFiles()
        Dim html = Page("?playlist=1")
        ' Subfolder tracks come first, then names in ordinal order, so FIVE sorts before four;
        ' notes.txt and cover.jpg are left out.
        Dim expected = {"six=disc2/six.mp3", "FIVE=FIVE.FLAC", "four=four.wav", "one=one.mp3", "three=three.ogg", "two=two.m4a"}.
            Select(Function(t) t.Replace("=", "=../../access_res_music/two/")).ToList()
        Assert.Equal(expected, Tracks(html))
        AssertLoads("../../access_res_music/two/FIVE.FLAC")
        AssertLoads("../../access_res_music/two/disc2/six.mp3")
        AssertLoads("../../access_res_music/two/cover.jpg")
    End Sub

    <Fact>
    Public Sub NavigationLinksNeighbouringAlbums()
        Dim html = Page("?playlist=1")
        ' The description is cut to 25 characters plus " ...", and "Short" below is kept whole.
        Assert.Matches("href=""play.aspx\?playlist=0""[^>]*>\s*<span[^>]*>Opening</span>\s*<span[^>]*>A long description that r \.\.\.</span>\s*<span[^>]*> 上一专辑 ", html)
        Assert.Contains("src=""../../access_res_music/one/front.jpg""", html)
        Assert.Matches("href=""play.aspx\?playlist=2""[^>]*>\s*<span[^>]*>Closing</span>\s*<span[^>]*>Short</span>\s*<span[^>]*><i[^>]*></i> 下一专辑 ", html)
        Assert.Contains("src=""../../access_res_music/three/c.jpg""", html)
        ' The first album has no previous link and the last has no next link.
        Assert.DoesNotContain("上一专辑", Page("?playlist=0"))
        Assert.DoesNotContain("下一专辑", Page("?playlist=2"))
    End Sub

    <Fact>
    Public Sub Mp3SubfolderIsPlayedWithNotice()
        Dim html = Page("?playlist=0")
        ' Album one's playlist holds only mp3/disc.mp3; disc.flac in the album root is not listed.
        Assert.Equal({"disc=../../access_res_music/one/mp3/disc.mp3"}, Tracks(html))
        Assert.Contains("style=""display:block""", html)
        ' With the subfolder in use, the notice is shown and the download flag becomes ny.
        Assert.Contains("&dls=ny""", html)
    End Sub

    <Fact>
    Public Sub BadInputGivesThePageWithoutPlaylist()
        ' An index of 2 is valid, but album three holds no audio files, so its playlist is also
        ' empty.
        For Each query In {"", "?playlist=abc", "?playlist=3", "?playlist=2"}
            Assert.Contains("var playlist = [];", Page(query))
        Next
    End Sub
End Class
