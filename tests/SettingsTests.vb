''' <summary>
''' Saves two songs in a Bookmarks through My.Settings, then reloads them. It checks that a
''' different object comes back with the same order and titles, with every song marked, and that it
''' can still be searched by address.
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub Favourites_ComeBackMarkedAfterSaveAndReload()
        Dim marks As New Bookmarks
        marks.Add(New Song With {.Title = "A - One", .Url = "http://host/one.mp3"})
        marks.Add(New Song With {.Title = "B - Two", .Url = "http://host/two.mp3"})
        My.Settings.Bookmarks = marks
        My.Settings.Save()
        My.Settings.Reload()

        Dim loaded As Bookmarks = My.Settings.Bookmarks
        Assert.NotSame(marks, loaded)
        Assert.Equal({"A - One", "B - Two"}, loaded.Select(Function(s) s.Title))
        Assert.All(loaded, Sub(s) Assert.True(s.Bookmarked))
        Assert.NotNull(loaded.Search("http://host/two.mp3"))
    End Sub
End Class
