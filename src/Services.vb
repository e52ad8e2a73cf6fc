' Turns text typed into a search box into remote song searches and suggestion lists. The
' auto-completion class watches key releases on a TextBox and waits for a pause using a
' DispatcherTimer. It then posts the typed text for suggestions and fills and shows a ListBox from
' the JSON reply; Enter in either control raises ItemSelected. Each search class derives from
' BaseService: Query starts an HttpDownloader request, and a handler wired to downloadCompleted
' reads the reply. On a failed download each handler calls Ready with no arguments, and the
' scraping handlers pass a list of Song objects to Ready. Where More is overridden, it raises
' CurrentPage by one and re-runs Query with the stored query string.
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Public Class DilandauAutoCompletionService

    Public TextBoxObject As System.Windows.Controls.TextBox
    Public ListBoxObject As System.Windows.Controls.ListBox
    Public Downloader As HttpDownloader
    Public Timer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Records whether the first suggestion was reached by moving up from a lower item;
    ''' onSuggestionInput uses it to need two Up presses on that item before leaving the list.
    ''' </summary>
    Private _zeroIndex As Boolean = True
    Public LastValue As String

    ''' <summary>
    ''' All handlers are wired once here. The 500 ms interval is the pause after the last key
    ''' release before a suggestion request is sent. The X-Requested-With header is added to the
    ''' downloader's web client headers.
    ''' </summary>
    Public Sub New(ByVal TextBoxObject As System.Windows.Controls.TextBox, ByVal ListBoxObject As System.Windows.Controls.ListBox)
        MyBase.new()
        Me.TextBoxObject = TextBoxObject
        Me.ListBoxObject = ListBoxObject
        Me.Downloader = New HttpDownloader
        Me.Timer = New System.Windows.Threading.DispatcherTimer
        Me.Timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler Me.TextBoxObject.KeyUp, AddressOf onInitDelay
        AddHandler Me.ListBoxObject.KeyUp, AddressOf onSuggestionInput
        AddHandler Me.ListBoxObject.SelectionChanged, AddressOf onSelectedItemChange
        AddHandler Me.Downloader.downloadCompleted, AddressOf onSuggestionReady
        AddHandler Me.Timer.Tick, AddressOf onUserInput
        Me.Downloader.getWebClientObject.Headers.Add("X-Requested-With", "XMLHttpRequest")
    End Sub

    ''' <summary>
    ''' Each key release in the text box stops the timer and starts it again, so only a pause in
    ''' typing reaches onUserInput. Enter drops the pending lookup, hides the list and raises
    ''' ItemSelected with the typed text. Down while the list is visible moves focus to the first
    ''' suggestion and leaves the timer stopped.
    ''' </summary>
    Public Sub onInitDelay(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If Timer.IsEnabled Then
            Timer.Stop()
        End If
        If e.Key = System.Windows.Input.Key.Enter Then
            CloseSuggestionBox()
            RaiseEvent ItemSelected(TextBoxObject.Text)
        Else
            If e.Key = System.Windows.Input.Key.Down AndAlso ListBoxObject.Visibility = System.Windows.Visibility.Visible Then
                ListBoxObject.SelectedIndex = 0
                ' The cast relies on the items being ListBoxItem instances, which is how
                ' onSuggestionReady adds them.
                DirectCast(ListBoxObject.SelectedItem, System.Windows.Controls.ListBoxItem).Focus()
                Exit Sub
            End If
            Timer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Timer tick handler; stopping the timer first makes it fire once per pause. Text longer than
    ''' two characters is sent for suggestions, and text shorter than two closes the list. Exactly
    ''' two characters changes nothing, e.g. going from 'abc' to 'ab' leaves the old list on screen,
    ''' while 'a' hides it.
    ''' </summary>
    Public Sub onUserInput()
        Timer.Stop()
        If TextBoxObject.Text.Length > 2 Then
            ' A request still running is cancelled, and onSuggestionReady ignores cancelled
            ' replies, so only the newest query fills the list.
            If Downloader.getWebClientObject.IsBusy Then
                Downloader.getWebClientObject.CancelAsync()
            End If
            ' The query goes in the request body as form data, URL-encoded so spaces or & in the
            ' text do not split it.
            Downloader.download("http://dilandau.eu/api/suggest_query/", HttpDownloader.DownloadMode.MODE_TEXT, Nothing, "query=" & WebUtils.URLEncode(TextBoxObject.Text))
        Else
            If TextBoxObject.Text.Length < 2 Then
                CloseSuggestionBox()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter copies the chosen item's Content into the text box, hides the list and raises
    ''' ItemSelected with it. For Up: moving Down to index 1 clears _zeroIndex, the first Up back to
    ''' index 0 only sets it again, and a second Up at index 0 deselects and refocuses the text box.
    ''' </summary>
    Public Sub onSuggestionInput(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Enter Then
            TextBoxObject.Text = ListBoxObject.SelectedItem.content
            CloseSuggestionBox()
            If Timer.IsEnabled Then
                Timer.Stop()
            End If
            RaiseEvent ItemSelected(ListBoxObject.SelectedItem.content)

        End If
        If e.Key = System.Windows.Input.Key.Up And ListBoxObject.SelectedIndex = 0 Then
            If _zeroIndex Then
                ListBoxObject.SelectedIndex = -1
                TextBoxObject.Focus()
            Else
                _zeroIndex = True
            End If
        End If
        If ListBoxObject.SelectedIndex > 0 Then
            _zeroIndex = False
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the highlighted suggestion into the text box while moving through the list; index
    ''' -1, set when leaving the list upward, is skipped so the text is kept. Setting Text from code
    ''' raises no KeyUp, so this does not start a new lookup.
    ''' </summary>
    Public Sub onSelectedItemChange()
        If ListBoxObject.SelectedIndex >= 0 Then
            TextBoxObject.Text = ListBoxObject.SelectedItem.content
        End If
    End Sub

    ''' <summary>
    ''' Fades in only when fully transparent, so an already shown list is not animated again.
    ''' </summary>
    Public Sub OpenSuggestionBox()
        ListBoxObject.Visibility = System.Windows.Visibility.Visible
        If ListBoxObject.Opacity = 0 Then
            Effects.FadeIn(ListBoxObject, 0.3, True)
        End If
    End Sub

    ''' <summary>
    ''' The Hidden state set here is what onInitDelay checks before letting Down enter the list.
    ''' </summary>
    Public Sub CloseSuggestionBox()
        Effects.FadeOut(ListBoxObject, 0.3, False)
        ListBoxObject.Visibility = System.Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The reply must be JSON whose response.queries is an array of strings; each string becomes a
    ''' ListBoxItem. An empty array closes the list. Any parse or shape error is caught and also
    ''' closes it.
    ''' </summary>
    Public Sub onSuggestionReady()
        If Downloader.isSuccess() And Not Downloader.isCancelled() Then
            Try
                Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                Dim obj As Object = jss.DeserializeObject(Downloader.response)
                ' Items are cleared before the empty check, so an empty reply leaves the list both
                ' hidden and empty.
                ListBoxObject.Items.Clear()
                If obj("response")("queries").Length = 0 Then
                    CloseSuggestionBox()
                    Exit Sub
                End If
                For Each item As String In obj("response")("queries")
                    ListBoxObject.Items.Add(New System.Windows.Controls.ListBoxItem() With {.Content = item})
                Next
                OpenSuggestionBox()
            Catch ex As Exception
                CloseSuggestionBox()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Raised with the final text when Enter is pressed in the box or on a suggestion.
    ''' </summary>
    Public Event ItemSelected(ByVal text As String)

End Class
Public Class DilandauService
    Inherits BaseService
    Public Name = "Dilandau"
    Public CurrentPage As Integer = 1
    ''' <summary>
    ''' Page slug scraped by GetNavLinks from every reply; Query needs it from page 2 onward.
    ''' </summary>
    Private _internalPageName As String

    Public Sub New()
        MyBase.New()
        AddHandler Downloader.downloadCompleted, AddressOf _completed
    End Sub

    ''' <summary>
    ''' Page 1 posts the query as form data. Later pages are fetched by GET from a URL built from
    ''' the slug and page number, e.g. slug 'abc' on page 3 gives 'abc-3.html'.
    ''' </summary>
    Public Overrides Sub Query(ByVal queryString As String)
        Me.queryString = queryString
        If CurrentPage = 1 Then
            Downloader.download("http://dilandau.eu/search/", HttpDownloader.DownloadMode.MODE_TEXT, Nothing, "query=" & WebUtils.URLEncode(queryString))
        Else
            ' http://en.dilandau.eu/download_music/houses%20of%20the%20holy-3.html
            Dim fullUrl As String = "http://en.dilandau.eu/download_music/" & _internalPageName & "-" & CurrentPage.ToString() & ".html"
            Downloader.download(fullUrl, HttpDownloader.DownloadMode.MODE_TEXT, Nothing, Nothing)
        End If
    End Sub

    Public Overrides Sub More()
        CurrentPage += 1
        Query(queryString)
    End Sub

    ''' <summary>
    ''' Reads the playlist JavaScript array embedded in the page. The slug is refreshed from each
    ''' successful reply before parsing, so More builds the next URL from the latest page.
    ''' </summary>
    Private Sub _completed(ByVal downloader As HttpDownloader)
        If Not downloader.isSuccess Then
            Ready()
            Exit Sub
        End If
        Dim html As String = downloader.response
        GetNavLinks(html)
        Dim regex As Regex = New Regex("var playlist = (\[.+?\]);")
        Dim match As Match = regex.Match(html)

        If Not match.Success Then
            Ready()
            Exit Sub
        End If
        Try
            ' Drops the last two characters of the captured array and closes it again with ], e.g.
            ' '[{a},{b},]' becomes '[{a},{b}]'.
            Dim ss As String = match.Groups(1).Value.Substring(0, match.Groups(1).Value.Length - 2) & "]"
            Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
            Dim obj As Object = jss.DeserializeObject(ss)
            Dim list As List(Of Song) = New List(Of Song)
            For Each item In obj
                ' Each entry needs author, title and file keys; the title shown is 'author -
                ' title' with both parts trimmed.
                list.Add(New Song() With {.Title = item("author").ToString().Trim & " - " & item("title").ToString.Trim, .Url = item("file")})
            Next
            Ready(list)
        Catch ex As Exception
            ' A playlist that fails to parse sets EOF and reports no songs.
            EOF = True
            Ready()
        End Try

    End Sub
    ''' <summary>
    ''' Takes the slug from the first numbered pagination link. The pattern matches the markup
    ''' literally, including the double space before rel. If no link matches, the slug becomes
    ''' empty.
    ''' </summary>
    Private Sub GetNavLinks(ByVal html As String)

        Dim regex As Regex = New Regex("<a href=""/[^/]+/([^""]+?)-\d+\.html""  rel=""nofollow"" class=""page_link page_number"">\d+</a>")
        Dim match As Match = regex.Match(html)
        _internalPageName = match.Groups(1).Value
    End Sub
End Class

Public Class GrooveSharkService

    Inherits BaseService
    Public Name = "GrooveShark"
    Public CurrentPage As Integer = 1

    Public Sub New()
        MyBase.New()
        AddHandler Downloader.downloadCompleted, AddressOf _completed
    End Sub

    ''' <summary>
    ''' Posts a fixed JSON request body and sets EOF right after starting the request.
    ''' </summary>
    Public Overrides Sub Query(ByVal queryString As String)
        Me.queryString = queryString
        Dim s As String = "{""header"":{""client"":""htmlshark"",""clientRevision"":20101222,""privacy"":0,""country"":{""ID"":""184"",""CC1"":""0"",""CC2"":""0"",""CC3"":""36028797018963968"",""CC4"":""0"",""IPR"":""9587""},""uuid"":""YOUR_UUID"",""session"":""YOUR_SESSION_ID"",""token"":""YOUR_TOKEN""},""method"":""getSearchResultsEx"",""parameters"":{""query"":""amel bent"",""type"":""Songs"",""guts"":0,""ppOverride"":false}}"
        Downloader.download("http://listen.grooveshark.com/more.php?getSearchResultsEx", HttpDownloader.DownloadMode.MODE_TEXT, Nothing, s)
        EOF = True
    End Sub

    ''' <summary>
    ''' On success the reply is read as a JSON dictionary and the first result's Name is looked up;
    ''' this handler calls Ready only on failure.
    ''' </summary>
    Private Sub _completed(ByVal downloader As HttpDownloader)
        If Not downloader.isSuccess Then
            Ready()
            Exit Sub
        End If
        Dim html As String = downloader.response
        Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
        Dim data As Dictionary(Of String, Object) = jss.DeserializeObject(html)
        Dim songName As String = data("result")("result")(0)("Name")
        MsgBox(data.ToString)
        Exit Sub
    End Sub
End Class

Public Class PoiskmService
    Inherits BaseService
    Public Name = "PoiskM"
    Public CurrentPage As Integer = 1

    Public Sub New()
        MyBase.New()
        AddHandler Downloader.downloadCompleted, AddressOf _completed
    End Sub

    ''' <summary>
    ''' Fetches one results page by GET and sets EOF as soon as the request starts; this class does
    ''' not override More.
    ''' </summary>
    Public Overrides Sub Query(ByVal queryString As String)
        Me.queryString = queryString
        Downloader.download("http://poiskm.ru/?c=search&q=" & WebUtils.URLEncode(queryString), HttpDownloader.DownloadMode.MODE_TEXT, Nothing, Nothing)
        EOF = True
    End Sub

    ''' <summary>
    ''' Pairs two lists scraped from the page by position: URLs from the px array and titles from
    ''' the songname spans. The i-th title takes the i-th URL, so the page must list them in the
    ''' same order and hold at least as many URLs as titles.
    ''' </summary>
    Private Sub _completed(ByVal downloader As HttpDownloader)
        If Not downloader.isSuccess Then
            Ready()
            Exit Sub
        End If
        Dim html As String = downloader.response
        Dim regex As Regex = New Regex("var px = \[(.+?)\];", RegexOptions.Singleline)
        Dim match As Match = regex.Match(html)
        regex = New Regex("<span id=""songname-\d+"".*?>(.+?)</span>")
        Dim matches As MatchCollection = regex.Matches(html)
        If Not match.Success Or matches.Count = 0 Then
            EOF = True
            Ready()
            Exit Sub
        End If
        Dim value As String = match.Groups(1).Value
        ' Each comma-separated element is taken as one quoted URL.
        Dim urls() As String = value.Split(","c)
        Dim clean_urls As List(Of String) = New List(Of String)
        For Each url As String In urls
            ' Strips the first and last character of each element and turns each Ω into /, e.g.
            ' 'hostΩfile.mp3' with its quotes becomes host/file.mp3.
            clean_urls.Add(url.Substring(1, url.Length - 2).Replace("Ω", "/"))
        Next
        Dim songs As List(Of Song) = New List(Of Song)
        For i As Integer = 0 To matches.Count - 1
            ' Titles are HTML-decoded so entities such as &amp; show as plain text.
            songs.Add(New Song() With {.Title = HtmlDecode(matches.Item(i).Groups(1).Value()), .Url = clean_urls.Item(i)})
        Next
        Ready(songs)
    End Sub
End Class

Public Class SkreemrService
    Inherits BaseService
    Public Name = "Skreemr"
    Public CurrentPage As Integer = 1

    Public Sub New()
        MyBase.New()
        AddHandler Downloader.downloadCompleted, AddressOf _completed
    End Sub

    Public Overrides Sub Query(ByVal queryString As String)
        Me.queryString = queryString
        ' Page 1 sends only q. Later pages add l=10 and a start offset s = (CurrentPage - 1) * 10,
        ' e.g. page 3 gives s=20.
        Downloader.download("http://www.skreemr.com/results.jsp?q=" & WebUtils.URLEncode(queryString) & IIf(CurrentPage > 1, "&l=10&s=" & ((CurrentPage - 1) * 10).ToString, ""), HttpDownloader.DownloadMode.MODE_TEXT, Nothing, Nothing)
    End Sub

    Public Overrides Sub More()
        CurrentPage += 1
        Query(queryString)
    End Sub

    Private Sub _completed(ByVal downloader As HttpDownloader)

        If Not downloader.isSuccess Then
            Ready()
            Exit Sub
        End If
        Dim html As String = downloader.response
        ' Group 1 is the link text used as the title and group 2 the soundFile value; Singleline
        ' lets .+? cross line breaks between them.
        Dim regex As Regex = New Regex("<h2><a href=""link\.jsp\?id=.+?;"">(.+?)</a>.+?&amp;soundFile=(.+?)'>", RegexOptions.Singleline)
        Dim matches As MatchCollection = regex.Matches(html)
        If matches.Count = 0 Then
            EOF = True
            Ready()
            Exit Sub
        End If
        Dim songs As ArrayList = New ArrayList
        For Each match As Match In matches
            ' The soundFile value is URL-decoded before it is stored as the song's Url.
            songs.Add(New Song() With {.Title = match.Groups(1).Value, .Url = WebUtils.URLDecode(match.Groups(2).Value)})
        Next
        Ready(songs)
    End Sub
End Class

Public Class WuzamService
    Inherits BaseService

    Public Name = "Wuzam"
    Public CurrentPage As Integer = 1
    Public Sub New()
        MyBase.New()
        AddHandler Downloader.downloadCompleted, AddressOf _completed
    End Sub
    ''' <summary>
    ''' The referer is set before each request. Page 1 posts the query. Later pages reuse the
    ''' address of the last response with &amp;page=N appended, e.g. page 2 adds &amp;page=2, so
    ''' they depend on an earlier request. With no response URI, nothing is requested.
    ''' </summary>
    Public Overrides Sub Query(ByVal queryString As String)
        Me.queryString = queryString
        Downloader.referer = "http://www.wuzam.com"
        If CurrentPage = 1 Then
            Downloader.download("http://www.wuzam.com/tracks/search", HttpDownloader.DownloadMode.MODE_TEXT, Nothing, "query=" & WebUtils.URLEncode(queryString))
        Else
            If Downloader.getWebClientObject.GetResponseUri IsNot Nothing Then
                Downloader.download(Downloader.getWebClientObject.GetResponseUri.ToString & "&page=" & CurrentPage.ToString, HttpDownloader.DownloadMode.MODE_TEXT, Nothing, Nothing)
            End If
        End If
    End Sub

    Public Overrides Sub More()
        CurrentPage += 1
        Query(queryString)
    End Sub

    Private Sub _completed(ByVal downloader As HttpDownloader)
        If Not downloader.isSuccess Then
            Ready()
            Exit Sub
        End If

        Dim html As String = downloader.response
        ' Named groups take title, artist and url from each track block; Singleline lets .*? span
        ' lines within a block.
        Dim regex As Regex = New Regex("<div class=""track"" id=""song_[^""]+?"">.*?MP3 Title:</span>(?<title>.+?)</a>.*?Artist:</span>(?<artist>.+?)<br>.+?value=""playerID=\d+&amp;soundFile=(?<url>.+?)"">", RegexOptions.Singleline)
        Dim matches As MatchCollection = regex.Matches(html)

        If matches.Count = 0 Then
            EOF = True
            Ready()
            Exit Sub
        End If
        Dim songs As ArrayList = New ArrayList
        For Each match As Match In matches
            ' The title is 'artist - title' with both parts trimmed, and the URL is decoded.
            songs.Add(New Song() With {.Title = (match.Groups("artist").Value.Trim & " - " & match.Groups("title").Value.Trim), .Url = WebUtils.URLDecode(match.Groups("url").Value.Trim)})
        Next
        Ready(songs)
    End Sub
End Class
