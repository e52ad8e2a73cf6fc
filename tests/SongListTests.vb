''' <summary>
''' Tests SongListObject, Bookmarks and Song on their own, with no network or Dispatcher. A song
''' whose address differs from a listed one only in letter case is refused and raised through
''' SongSkipped as that same object. A blank or missing title becomes [untitled]. Bookmarks marks
''' what it takes and finds by address ignoring case, giving Nothing for an unknown or Nothing
''' address. Durations have unbounded minutes and two-digit seconds: 125 gives 2:05 and 3600 gives
''' 60:00.
''' </summary>
Public Class SongListTests
    <Fact>
    Public Sub Add_SkipsAListedUrlInAnyCase()
        Dim list As New SongListObject
        Dim skipped As New List(Of Song)
        AddHandler list.SongSkipped, Sub(s) skipped.Add(s)
        list.Add(New Song With {.Title = "A - One", .Url = "http://host/One.mp3"})
        Dim again As New Song With {.Title = "A - One again", .Url = "HTTP://HOST/one.MP3"}
        list.Add(again)
        Assert.Equal(1, list.Count)
        Assert.Same(again, Assert.Single(skipped))
    End Sub

    <Fact>
    Public Sub Add_NamesABlankOrMissingTitle()
        Dim list As New SongListObject
        list.Add(New Song With {.Title = "  ", .Url = "http://host/x.mp3"})
        list.Add(New Song)
        Assert.Equal({"[untitled]", "[untitled]"}, list.Select(Function(s) s.Title))
    End Sub

    <Fact>
    Public Sub Bookmarks_AddMarksAndSearchIgnoresCase()
        Dim marks As New Bookmarks
        Dim song As New Song With {.Title = "A - One", .Url = "http://host/One.mp3"}
        marks.Add(song)
        Assert.True(song.Bookmarked)
        Assert.Same(song, marks.Search("http://HOST/one.mp3"))
        Assert.Null(marks.Search("http://host/two.mp3"))
        Assert.Null(marks.Search(Nothing))
    End Sub

    <Theory>
    <InlineData(125, "2:05")>
    <InlineData(3600, "60:00")>
    Public Sub SetDurationFromSec_ShowsMinutesAndPaddedSeconds(ByVal seconds As Integer, ByVal shown As String)
        Dim song As New Song
        song.SetDurationFromSec(seconds)
        Assert.Equal(shown, song.Duration)
    End Sub
End Class
