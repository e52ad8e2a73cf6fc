''' <summary>
''' Starts the music sites' stand-in and points the program's requests at it, as its proxy.
''' </summary>
Public Class StandInSites
    Implements IDisposable
    Public ReadOnly Sites As StandIn

    Public Sub New()
        Dim port As Integer = FreePort()
        Sites = New StandIn(port)
        Sites.Start()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
    End Sub

    ''' <summary>
    ''' A port that nothing listens on now.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        ' Port 0 makes the system pick an unused loopback port, which is read back and then
        ' released for StandIn to bind.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sites.Stop()
    End Sub
End Class

''' <summary>
''' xUnit builds a new SitesTests for each test, so Pages, Listed and Service start empty each time,
''' while one StandInSites is shared by all the tests of the class.
''' </summary>
Public Class SitesTests
    Implements IClassFixture(Of StandInSites)

    Private ReadOnly Pages As New List(Of KeyValuePair(Of BaseService, Song()))
    Private ReadOnly Listed As New SongListObject
    Private ReadOnly Service As New ServiceAggregator

    Public Sub New(ByVal fixture As StandInSites)
        ' This must be set before any request starts, so that WebClient completions post to this
        ' thread's Dispatcher, which RunUntil pumps.
        UseDispatcher()
        ' As MainWindow.SearchCompleted adds each page.
        AddHandler Service.QueryCompleted, Sub(source, data)
                                               Pages.Add(New KeyValuePair(Of BaseService, Song())(source, data))
                                               If data IsNot Nothing Then
                                                   For Each song As Song In data
                                                       Listed.Add(song)
                                                   Next
                                               End If
                                           End Sub
    End Sub

    Private Function Answered(ByVal count As Integer) As Boolean
        ' Waits for exactly count reports and then checks that the aggregator has counted each one
        ' off. For example, a Query to four services needs Answered(4).
        Return RunUntil(Function() Pages.Count = count) AndAlso Service.GetActiveQueriesCount = 0
    End Function

    Private Function SongsOf(ByVal site As Type) As Song()
        ' Enumerable.Last with a predicate throws if that service has reported no page, so a
        ' missing report fails the test.
        Return Pages.Last(Function(p) p.Key.GetType Is site).Value
    End Function

    <Fact>
    Public Sub Search_ListsEachMatchingSongOnceFromEverySite()
        Service.Query("PEPPER club")
        Assert.True(Answered(4))
        Dim expected() As String = {"Salt & Pepper Club - Don't Stop the Beat", "Salt & Pepper Club - Rock 'n' Roll Kitchen", "Salt & Pepper Club - Spice Market"}
        ' All four sites link a song at the same FileUrl, and SongListObject skips an address it
        ' already holds, so 12 results collapse to these 3.
        Assert.Equal(expected, Listed.Select(Function(s) s.Title).OrderBy(Function(t) t))
        ' Each site's page, which the stand-in sends deflated, is read whole: titles unescaped,
        ' file addresses decoded.
        For Each page In Pages
            Assert.Equal(expected, page.Value.Select(Function(s) s.Title).OrderBy(Function(t) t))
            Assert.All(page.Value, Sub(s) Assert.Equal(StandIn.FileUrl(s.Title), s.Url))
        Next
        ' Four reports from four distinct services show that no site reported twice and none
        ' stayed silent.
        Assert.Equal(4, Pages.Select(Function(p) p.Key).Distinct.Count)
    End Sub

    <Fact>
    Public Sub More_BringsNextPagesUntilEachSiteIsAtEOF()
        Service.Query("blue harbor")
        Assert.True(Answered(4))
        ' "blue harbor" matches 14 catalogue songs. Poiskm sends all of them at once and is then
        ' at EOF, so the paging sites' first 10 are all among them.
        Assert.Equal(14, Listed.Count)
        Assert.True(SongsOf(GetType(PoiskmService)).Length = 14 AndAlso Service.Services.OfType(Of PoiskmService).Single.EOF)

        Pages.Clear()
        Service.More()
        ' Only three answer, because More asks only the services that are not at EOF, and Poiskm
        ' is one that is.
        Assert.True(Answered(3))
        For Each site As Type In {GetType(DilandauService), GetType(SkreemrService), GetType(WuzamService)}
            ' The second page holds the 4 matches left after the first 10 (14 − 10).
            Assert.Equal({"Blue Harbor - Fog Horn Blues", "Blue Harbor - Driftwood", "Blue Harbor - Sea Glass", "Blue Harbor - Last Ferry Home"},
                         SongsOf(site).Select(Function(s) s.Title))
        Next
        Assert.False(Service.Services.OfType(Of SkreemrService).Single.EOF)

        Pages.Clear()
        Service.More()
        Assert.True(Answered(3))
        Assert.True(Service.Services.OfType(Of SkreemrService).Single.EOF)
        Assert.True(Service.Services.OfType(Of WuzamService).Single.EOF)
        ' The third round adds nothing, so the list still holds the 14 songs from the first
        ' search.
        Assert.Equal(14, Listed.Count)
    End Sub

    <Fact>
    Public Sub Search_WhenTheSitesDoNotAnswer_ReportsEachPageWithNothing()
        Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        ' A proxy port that nothing listens on makes every site request fail. The Finally block
        ' restores the shared proxy for the class's other tests.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & StandInSites.FreePort())
        Try
            Service.Query("blue harbor")
            Assert.True(Answered(4))
            Assert.All(Pages, Sub(p) Assert.Null(p.Value))
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

    <Fact>
    Public Sub Download_SavesTheWholeFileWithRisingProgress()
        Dim song As New Song With {.Title = "Nora Vale - Letters", .Url = StandIn.FileUrl("Nora Vale - Letters")}
        Dim file As String = IO.Path.GetTempFileName()
        Dim progress As New List(Of Integer)
        Dim success As Boolean? = Nothing
        AddHandler song.PropertyChanged, Sub() If song.DownloadProgress <> "" Then progress.Add(CInt(song.DownloadProgress.TrimEnd("%"c)))
        AddHandler song.DownloadCompleted, Sub(s, ok) success = ok
        song.Download(file)
        Assert.True(RunUntil(Function() success.HasValue))
        Assert.True(success.Value)
        Assert.True(song.IsDownloaded)
        ' The title is 19 characters, so the file is 200000 + 1000 × 19 = 219000 bytes, sent in 14
        ' chunks of up to 16384 bytes with a pause after each. That pacing gives several
        ' percentages between 0 and 100.
        Assert.Equal(StandIn.FileLength(song.Title), New IO.FileInfo(file).Length)
        Assert.StartsWith(song.Title, IO.File.ReadAllText(file))
        Assert.True(progress.Where(Function(p) p > 0 AndAlso p < 100).Count > 1)
        ' Progress must never go down: sorting the values must leave them unchanged.
        Assert.Equal(progress.OrderBy(Function(p) p), progress)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Download_WhileTheClientIsBusy_EndsTheRunningCallAndSendsEachHeaderOnce()
        ' As the suggestion box asks again while its last request still runs.
        Dim downloader As New HttpDownloader
        Dim ended As New List(Of Boolean)
        AddHandler downloader.downloadCompleted, Sub(d) ended.Add(d.isSuccess)
        Dim file As String = IO.Path.GetTempFileName()
        downloader.download(StandIn.FileUrl("Nora Vale - Letters"), HttpDownloader.DownloadMode.MODE_BINARY, file)
        downloader.download("http://dilandau.eu/api/suggest_query/", HttpDownloader.DownloadMode.MODE_TEXT, Nothing, "query=nora")
        Assert.True(RunUntil(Function() ended.Count = 2))
        ' The second download call, made while the first is still running, ends the first with
        ' False before the suggestion request succeeds.
        Assert.Equal({False, True}, ended)
        Assert.Contains("Nora Vale - Letters", downloader.response)
        ' A header added on each call would read "en-us,en-us" here; an exact match shows it is
        ' set only once.
        Assert.Equal("en-us", downloader.getWebClientObject.Headers(Net.HttpRequestHeader.AcceptLanguage))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub CancelDownload_EndsARunningDownloadWithNoSuccess()
        Dim song As New Song With {.Title = "Nora Vale - Winter Train", .Url = StandIn.FileUrl("Nora Vale - Winter Train")}
        Dim file As String = IO.Path.GetTempFileName()
        Dim success As Boolean? = Nothing
        AddHandler song.DownloadCompleted, Sub(s, ok) success = ok
        song.Download(file)
        ' Waiting until progress passes 0% makes the cancel hit a transfer that is running, not
        ' one that has not yet started.
        Assert.True(RunUntil(Function() song.DownloadProgress <> "" AndAlso song.DownloadProgress <> "0%"))
        song.CancelDownload()
        Assert.True(RunUntil(Function() success.HasValue))
        Assert.False(success.Value)
        Assert.False(song.IsDownloaded)
        ' Cancelling clears the shown progress back to an empty string.
        Assert.Equal("", song.DownloadProgress)
        IO.File.Delete(file)
    End Sub
End Class
