''' <summary>
''' Holds bookmarked songs: adding one flags it as bookmarked, and a lookup finds a song by its Url.
''' </summary>
Public Class Bookmarks
    Inherits SongListObject

    Public Overloads Sub Add(ByRef song As Song)
        song.Bookmarked = True
        MyBase.Add(song)
    End Sub

    Public Function Search(ByVal Url As String) As Song
        For Each i In Me
            ' Compares case-insensitively and returns the first match, or Nothing if none matches.
            If LCase(i.Url) = LCase(Url) Then
                Return i
            End If
        Next
        Return Nothing
    End Function
End Class
