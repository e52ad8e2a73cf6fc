' Stand-in for the music sites that the program searches (Dilandau, Skreemr, Wuzam and Poiskm) and
' for the song files that their pages link, since those sites can't be reached here. The program
' reaches it as its web proxy; each answer is made from catalogue.txt and the request, in the shape
' that the site's service in src/Services.vb reads.

''' <summary>
''' Answers proxy requests for the music sites. Start it with the port as its argument.
''' </summary>
Public Class StandIn
    ''' <summary>
    ''' Every site links a song's file at the same address, on this host.
    ''' </summary>
    Public Const FilesHost As String = "files.music.test"
    Private Const PageSize As Integer = 10
    Private ReadOnly Listener As New HttpListener
    ''' <summary>
    ''' The catalogue's songs, as "Artist - Title".
    ''' </summary>
    Public ReadOnly Songs As New List(Of String)

    Public Sub New(ByVal port As Integer)
        For Each line As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.txt"))
            If line.Trim <> "" AndAlso Not line.StartsWith("#") Then Songs.Add(line.Trim)
        Next
        ' A proxy request names the site that it asks, so every host is taken.
        Listener.Prefixes.Add("http://*:" & port & "/")
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim site As New StandIn(CInt(args(0)))
        site.Start()
        Console.WriteLine("Music sites' stand-in: point the proxy at http://127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        Listener.Start()
        Call New Threading.Thread(AddressOf Listen) With {.IsBackground = True}.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Listen()
        Try
            Do
                Dim context As HttpListenerContext = Listener.GetContext()
                Call New Threading.Thread(Sub() Answer(context)).Start()
            Loop
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            ' Stopped.
        End Try
    End Sub

    Public Shared Function FileUrl(ByVal song As String) As String
        Return "http://" & FilesHost & "/songs/" & Regex.Replace(song.ToLower, "[^a-z0-9]+", "-").Trim("-"c) & ".mp3"
    End Function

    Public Shared Function FileLength(ByVal song As String) As Integer
        Return 200000 + 1000 * song.Length
    End Function

    ''' <summary>
    ''' The songs that hold every word of the query, ignoring case.
    ''' </summary>
    Private Function Matching(ByVal query As String) As List(Of String)
        Dim words() As String = If(query, "").ToLower.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return Songs.Where(Function(s) words.Length > 0 AndAlso words.All(Function(w) s.ToLower.Contains(w))).ToList
    End Function

    Private Sub Answer(ByVal context As HttpListenerContext)
        Try
            Dim url As Uri = context.Request.Url
            Dim args As Specialized.NameValueCollection = HttpUtility.ParseQueryString(url.Query)
            Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(New IO.StreamReader(context.Request.InputStream).ReadToEnd)
            Dim dilandauPage As Match = Regex.Match(url.AbsolutePath, "^/download_music/(.+)-(\d+)\.html$")
            Dim file As String = Songs.FirstOrDefault(Function(s) FileUrl(s) = "http://" & url.Host & url.AbsolutePath)
            Select Case True
                Case url.Host = "dilandau.eu" AndAlso url.AbsolutePath = "/search/"
                    Send(context, Dilandau(form("query"), 1))
                Case url.Host = "en.dilandau.eu" AndAlso dilandauPage.Success
                    Send(context, Dilandau(Uri.UnescapeDataString(dilandauPage.Groups(1).Value), CInt(dilandauPage.Groups(2).Value)))
                Case url.Host = "dilandau.eu" AndAlso url.AbsolutePath = "/api/suggest_query/"
                    Dim answer As New Dictionary(Of String, Object) From {{"response", New Dictionary(Of String, Object) From {{"queries", Matching(form("query")).Take(PageSize)}}}}
                    Send(context, New Script.Serialization.JavaScriptSerializer().Serialize(answer))
                Case url.Host = "www.skreemr.com" AndAlso url.AbsolutePath = "/results.jsp"
                    Send(context, Skreemr(args("q"), CInt(Val(args("s")))))
                Case url.Host = "www.wuzam.com" AndAlso url.AbsolutePath = "/tracks/search" AndAlso context.Request.HttpMethod = "POST"
                    context.Response.Redirect("http://www.wuzam.com/tracks/search?query=" & Uri.EscapeDataString(form("query")))
                    context.Response.Close()
                Case url.Host = "www.wuzam.com" AndAlso url.AbsolutePath = "/tracks/search"
                    ' Each next page adds &page=N to the address before it, so the last one counts.
                    Dim pages() As String = If(args.GetValues("page"), {"1"})
                    Send(context, Wuzam(args("query"), CInt(pages.Last)))
                Case url.Host = "poiskm.ru" AndAlso args("c") = "search"
                    Send(context, Poiskm(args("q")))
                Case url.Host = FilesHost AndAlso file IsNot Nothing
                    SendFile(context, file)
                Case Else
                    context.Response.StatusCode = 404
                    context.Response.Close()
            End Select
        Catch ex As Exception
            ' The client went away, as a cancelled download does.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Function Page(ByVal found As List(Of String), ByVal offset As Integer) As List(Of String)
        Return found.Skip(offset).Take(PageSize).ToList
    End Function

    Private Function Dilandau(ByVal query As String, ByVal number As Integer) As String
        Dim found As List(Of String) = Matching(query)
        Dim json As New Script.Serialization.JavaScriptSerializer
        Dim html As New Text.StringBuilder("<html><body><script>var playlist = [")
        For Each song As String In Page(found, (number - 1) * PageSize)
            Dim parts() As String = song.Split({" - "}, 2, StringSplitOptions.None)
            html.Append(json.Serialize(New Dictionary(Of String, String) From {{"author", parts(0)}, {"title", parts(1)}, {"file", FileUrl(song)}})).Append(",")
        Next
        html.AppendLine("];</script>")
        For i As Integer = 1 To Math.Max(1, (found.Count + PageSize - 1) \ PageSize)
            html.AppendLine("<a href=""/download_music/" & Uri.EscapeDataString(query) & "-" & i & ".html""  rel=""nofollow"" class=""page_link page_number"">" & i & "</a>")
        Next
        Return html.Append("</body></html>").ToString
    End Function

    Private Function Skreemr(ByVal query As String, ByVal offset As Integer) As String
        Dim html As New Text.StringBuilder("<html><body>" & vbLf)
        For Each song As String In Page(Matching(query), offset)
            html.AppendLine("<h2><a href=""link.jsp?id=" & Songs.IndexOf(song) & "&amp;"">" & song & "</a></h2>")
            html.AppendLine("<embed src='/player.swf?playerID=1&amp;soundFile=" & HttpUtility.UrlEncode(FileUrl(song)) & "'>")
        Next
        Return html.Append("</body></html>").ToString
    End Function

    Private Function Wuzam(ByVal query As String, ByVal number As Integer) As String
        Dim html As New Text.StringBuilder("<html><body>" & vbLf)
        For Each song As String In Page(Matching(query), (number - 1) * PageSize)
            Dim parts() As String = song.Split({" - "}, 2, StringSplitOptions.None)
            Dim id As Integer = Songs.IndexOf(song)
            html.AppendLine("<div class=""track"" id=""song_" & id & """>")
            html.AppendLine("<a href=""/tracks/" & id & """><span>MP3 Title:</span> " & parts(1) & "</a><br>")
            html.AppendLine("<span>Artist:</span> " & parts(0) & "<br>")
            html.AppendLine("<param name=""flashvars"" value=""playerID=" & id & "&amp;soundFile=" & HttpUtility.UrlEncode(FileUrl(song)) & """>")
            html.AppendLine("</div>")
        Next
        Return html.Append("</body></html>").ToString
    End Function

    Private Function Poiskm(ByVal query As String) As String
        Dim found As List(Of String) = Matching(query)
        ' The addresses are written with Ω for each slash.
        Dim html As New Text.StringBuilder("<html><body><script>var px = [")
        html.Append(String.Join(",", found.Select(Function(s) """" & FileUrl(s).Replace("/", "Ω") & """"))).AppendLine("];</script>")
        For i As Integer = 0 To found.Count - 1
            html.AppendLine("<span id=""songname-" & i & """ class=""name"">" & HttpUtility.HtmlEncode(found(i)) & "</span>")
        Next
        Return html.Append("</body></html>").ToString
    End Function

    Private Sub Send(ByVal context As HttpListenerContext, ByVal answer As String)
        Dim body() As Byte = Text.Encoding.UTF8.GetBytes(answer)
        context.Response.ContentType = If(answer.StartsWith("{"), "application/json", "text/html") & "; charset=utf-8"
        ' As the sites do, a page goes deflated to a client that accepts it.
        If If(context.Request.Headers("Accept-Encoding"), "").Contains("deflate") Then
            Dim packed As New IO.MemoryStream
            Using deflate As New IO.Compression.DeflateStream(packed, IO.Compression.CompressionMode.Compress)
                deflate.Write(body, 0, body.Length)
            End Using
            body = packed.ToArray
            context.Response.AddHeader("Content-Encoding", "deflate")
        End If
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' The song's file: its name repeated to its length, sent at a network's pace so that progress
    ''' shows.
    ''' </summary>
    Private Sub SendFile(ByVal context As HttpListenerContext, ByVal song As String)
        ' Unlike a real MP3, the body is plain UTF-8 text under an audio/mpeg type, so a player
        ' cannot decode it as sound; only its address and its length from FileLength match a file.
        Dim line() As Byte = Text.Encoding.UTF8.GetBytes(song & vbLf)
        Dim length As Integer = FileLength(song)
        Dim chunk(16383) As Byte
        context.Response.ContentType = "audio/mpeg"
        context.Response.ContentLength64 = length
        For sent As Integer = 0 To length - 1 Step chunk.Length
            Dim count As Integer = Math.Min(chunk.Length, length - sent)
            For i As Integer = 0 To count - 1
                chunk(i) = line((sent + i) Mod line.Length)
            Next
            context.Response.OutputStream.Write(chunk, 0, count)
            Threading.Thread.Sleep(25)
        Next
        context.Response.Close()
    End Sub
End Class
