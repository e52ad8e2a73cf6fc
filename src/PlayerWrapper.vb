''' <summary>
''' Plays an address or a local file on WPF's MediaPlayer and reports its progress. Times are in
''' seconds.
''' </summary>
Public Class PlayerWrapper
    Private WithEvents Player As New System.Windows.Media.MediaPlayer
    Private WithEvents PositionTimer As System.Windows.Threading.DispatcherTimer
    Private OpenTimeout As DeferredCall
    Private _url As String

    ''' <summary>
    ''' A source that has not opened after this many milliseconds raises OnError.
    ''' </summary>
    Public TimeoutMs As Integer

    Public Event OnPositionChanged()
    Public Event OnTimeChanged(ByVal position As Double)
    Public Event OnDownloadProgressChanged(ByVal percent As Integer)
    Public Event OnError()
    Public Event OnNextSong()
    Public Event OnStartBuffering()
    Public Event OnEndBuffering()

    ''' <summary>
    ''' How often, while a song plays, its position is raised.
    ''' </summary>
    Public WriteOnly Property PositionRefreshIntervalMs() As Integer
        Set(ByVal value As Integer)
            PositionTimer = CreateTimer(value)
        End Set
    End Property

    Public Property URL() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
            If OpenTimeout IsNot Nothing Then OpenTimeout.Cancel()
            OpenTimeout = New DeferredCall(Sub() RaiseEvent OnError(), TimeoutMs)
            Player.Open(New Uri(value))
        End Set
    End Property

    Public Sub Play()
        Player.Play()
        PositionTimer.Start()
    End Sub

    Public Sub Pause()
        Player.Pause()
        PositionTimer.Stop()
    End Sub

    ''' <summary>
    ''' 0 until the length of the source is known.
    ''' </summary>
    Public Function GetDuration() As Double
        Return If(Player.NaturalDuration.HasTimeSpan, Player.NaturalDuration.TimeSpan.TotalSeconds, 0)
    End Function

    Public Function GetPosition() As Double
        Return Player.Position.TotalSeconds
    End Function

    Public Sub SetPosition(ByVal seconds As Double)
        Player.Position = TimeSpan.FromSeconds(seconds)
    End Sub

    Private Sub PositionTimer_Tick() Handles PositionTimer.Tick
        RaiseEvent OnPositionChanged()
        RaiseEvent OnTimeChanged(GetPosition)
        RaiseEvent OnDownloadProgressChanged(CInt(Player.DownloadProgress * 100))
    End Sub

    Private Sub Player_MediaOpened() Handles Player.MediaOpened
        OpenTimeout.Cancel()
    End Sub

    Private Sub Player_MediaFailed() Handles Player.MediaFailed
        OpenTimeout.Cancel()
        RaiseEvent OnError()
    End Sub

    Private Sub Player_MediaEnded() Handles Player.MediaEnded
        RaiseEvent OnNextSong()
    End Sub

    Private Sub Player_BufferingStarted() Handles Player.BufferingStarted
        RaiseEvent OnStartBuffering()
    End Sub

    Private Sub Player_BufferingEnded() Handles Player.BufferingEnded
        RaiseEvent OnEndBuffering()
    End Sub
End Class
