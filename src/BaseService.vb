''' <summary>
''' A music site that ServiceAggregator searches. Each page the site answers is reported once
''' through QueryCompleted: its songs, or Nothing where the page failed.
''' </summary>
Public MustInherit Class BaseService
    Public Downloader As New HttpDownloader
    Public queryString As String
    ''' <summary>
    ''' True once the site has no more pages.
    ''' </summary>
    Public EOF As Boolean

    Public Event QueryCompleted(ByVal sourceService As BaseService, ByVal data() As Song)

    Public MustOverride Sub Query(ByVal queryString As String)

    ''' <summary>
    ''' A site that does not page has no more songs.
    ''' </summary>
    Public Overridable Sub More()
        EOF = True
        Ready()
    End Sub

    Protected Sub Ready()
        RaiseEvent QueryCompleted(Me, Nothing)
    End Sub

    Protected Sub Ready(ByVal songs As IEnumerable)
        RaiseEvent QueryCompleted(Me, songs.Cast(Of Song).ToArray)
    End Sub
End Class
