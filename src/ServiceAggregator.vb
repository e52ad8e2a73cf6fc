''' <summary>
''' Runs the music sites' services as one search and raises each page that a service finishes.
''' </summary>
Public Class ServiceAggregator
    Public Services As New List(Of BaseService) From {New DilandauService, New SkreemrService, New WuzamService, New PoiskmService}
    Private _activeQueries As Integer

    Public Event QueryStarted()
    Public Event QueryCompleted(ByVal sourceService As BaseService, ByVal data() As Song)

    Public Sub New()
        For Each s As BaseService In Services
            AddHandler s.QueryCompleted, AddressOf _serviceCompleted
        Next
    End Sub

    Public Sub Query(ByVal query As String)
        Start(Services, Sub(s) s.Query(query))
    End Sub

    ''' <summary>
    ''' Asks the next page of every service that is not at EOF.
    ''' </summary>
    Public Sub More()
        Start(Services.Where(Function(s) Not s.EOF).ToList, Sub(s) s.More())
    End Sub

    Private Sub Start(ByVal started As List(Of BaseService), ByVal ask As Action(Of BaseService))
        RaiseEvent QueryStarted()
        ' Counted before any service starts, so a page that is reported at once is counted off too.
        _activeQueries = started.Count
        For Each s As BaseService In started
            ask(s)
        Next
    End Sub

    Public Function GetActiveQueriesCount() As Integer
        Return _activeQueries
    End Function

    Public Function IsEOF() As Boolean
        Return Services.All(Function(s) s.EOF)
    End Function

    Private Sub _serviceCompleted(ByVal sourceService As BaseService, ByVal data() As Song)
        _activeQueries -= 1
        RaiseEvent QueryCompleted(sourceService, data)
    End Sub
End Class
