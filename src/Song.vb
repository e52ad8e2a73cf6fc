' Represents one search result that can be bound to the UI, saved with XmlSerializer and
' downloaded to a file. Download creates a new HttpDownloader per call and feeds its percent
' progress into DownloadProgress, the one property that raises PropertyChanged. On completion it
' marks the song downloaded on success and raises DownloadCompleted. SongListObject is an
' observable collection that can reject a song whose Url matches one already held, ignoring case,
' and reports it through SongSkipped.
Imports System.Xml.Serialization

<Serializable()>
Public Class Song
    Implements ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Left out of XML serialization along with IsPlaying and IsAccessible.
    ''' </summary>
    <XmlIgnore()>
    Public UserData As Object = New Object()

    Private _title As String
    Private Downloader As HttpDownloader
    Private _url As String
    Private _duration As String
    Private _localFilename As String
    Private _isPlaying As Boolean
    Private _isAccessible As Boolean = True
    Private _progress As String
    Private _downloaded As Boolean
    Private _bookmarked As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Replaces any earlier downloader and writes Url in binary mode to Filename; IsDownloading and
    ''' CancelDownload then refer to this new one.
    ''' </summary>
    Public Sub Download(ByVal Filename As String)
        Downloader = New HttpDownloader
        AddHandler Downloader.progressChanged, AddressOf _progressUpdate
        AddHandler Downloader.downloadCompleted, AddressOf _downloadCompleted
        Downloader.download(Url, HttpDownloader.DownloadMode.MODE_BINARY, Filename, Nothing)
    End Sub
    ''' <summary>
    ''' Acts only while the web client is busy. DoEvents pumps pending messages after cancel, and
    ''' then the progress text is cleared.
    ''' </summary>
    Public Sub CancelDownload()
        If IsDownloading Then
            Downloader.cancel()
            System.Windows.Forms.Application.DoEvents()
            DownloadProgress = ""
        End If
    End Sub
    ''' <summary>
    ''' Runs after success and failure alike: progress is cleared either way, and IsDownloaded
    ''' becomes true only on success.
    ''' </summary>
    Private Sub _downloadCompleted()
        If Downloader.isSuccess Then
            _downloaded = True
        End If
        DownloadProgress = ""
        RaiseEvent DownloadCompleted(Me, Downloader.isSuccess)
    End Sub
    Private Sub _progressUpdate(ByVal value As Integer)
        DownloadProgress = value.ToString & "%"
    End Sub
    Public Event DownloadCompleted(ByVal song As Song, ByVal success As Boolean)

    ''' <summary>
    ''' Formats seconds as m:ss with minutes unbounded, e.g. 125 gives min 2 and sec 5, so '2:05';
    ''' 3600 gives '60:00'.
    ''' </summary>
    Public Sub SetDurationFromSec(ByVal s As Integer)
        Dim min As Integer = Math.Floor(s / 60)
        Dim sec As Integer = s - min * 60
        Duration = min.ToString & ":" & sec.ToString.PadLeft(2, "0")
    End Sub

#Region "Properties"

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property Url() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
        End Set
    End Property

    Public Property Duration() As String
        Get
            Return _duration
        End Get
        Set(ByVal value As String)
            _duration = value
        End Set
    End Property

    Public Property LocalFilename() As String
        Get
            Return _localFilename
        End Get
        Set(ByVal value As String)
            _localFilename = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property IsPlaying() As Boolean
        Get
            Return _isPlaying
        End Get
        Set(ByVal value As Boolean)
            _isPlaying = value
        End Set
    End Property
    <XmlIgnore()>
    Public Property IsAccessible() As Boolean
        Get
            Return _isAccessible
        End Get
        Set(ByVal value As Boolean)
            _isAccessible = value
        End Set
    End Property
    ''' <summary>
    ''' Shows an explanation in place of the title when the song is marked inaccessible.
    ''' </summary>
    Public ReadOnly Property TooltipText() As String
        Get
            If Not _isAccessible Then
                Return "Unable to play or download this song because it's server is not responding."
            End If
            Return Title
        End Get
    End Property
    ''' <summary>
    ''' NotAccessible takes priority over the playing flag; otherwise IsPlaying maps to Playing or
    ''' Paused.
    ''' </summary>
    Public ReadOnly Property PlayState() As PlayState
        Get
            If Not _isAccessible Then
                Return ZentaLio.PlayState.NotAccessible
            End If
            Return IIf(_isPlaying, ZentaLio.PlayState.Playing, ZentaLio.PlayState.Paused)
        End Get
    End Property
    Public Property DownloadProgress() As String
        Get
            Return _progress
        End Get
        Set(ByVal value As String)
            ' Raises the notification only when the text actually changes, so repeated identical
            ' percentages do not refresh bindings.
            If Not _progress = value Then
                _progress = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("DownloadProgress"))
            End If
        End Set
    End Property
    Public ReadOnly Property IsDownloaded() As Boolean
        Get
            Return _downloaded
        End Get
    End Property
    ''' <summary>
    ''' False before the first Download; after that it follows the web client's busy state.
    ''' </summary>
    Public ReadOnly Property IsDownloading() As Boolean
        Get
            If Downloader Is Nothing Then
                Return False
            End If
            Return Downloader.getWebClientObject.IsBusy
        End Get
    End Property
    ''' <summary>
    ''' This property raises no change notification, so BookmarkImage is not refreshed in
    ''' bindings on its own.
    ''' </summary>
    Public Property Bookmarked() As Boolean
        Get
            Return _bookmarked
        End Get
        Set(ByVal value As Boolean)
            _bookmarked = value
        End Set
    End Property
    Public ReadOnly Property BookmarkImage() As String
        Get
            Return IIf(Bookmarked, "Images/bookmark_on.png", "Images/bookmark_off.png")
        End Get
    End Property

#End Region
End Class

Public Class SongListObject
    Inherits ObjectModel.ObservableCollection(Of Song)

    ''' <summary>
    ''' When true, Add rejects a song whose Url equals, ignoring case, one already in the list.
    ''' </summary>
    Public CheckForUnqUrl As Boolean = True

    ''' <summary>
    ''' Overloads hides the base Add only for calls made through a SongListObject reference; calls
    ''' through the base collection type skip the title fix and the duplicate check. The check scans
    ''' the whole list on each Add, so adding n songs takes about n²/2 comparisons.
    ''' </summary>
    Public Overloads Sub Add(ByVal song As Song)
        ' A blank or missing title is replaced before the duplicate check, so a song that is then
        ' skipped still has the new title.
        If String.IsNullOrWhiteSpace(song.Title) Then
            song.Title = "[untitled]"
        End If
        If CheckForUnqUrl Then
            For Each s As Song In Me
                If LCase(s.Url) = LCase(song.Url) Then
                    RaiseEvent SongSkipped(song)
                    Exit Sub
                End If
            Next
        End If
        MyBase.Add(song)
    End Sub

    Public Event SongSkipped(ByVal Song As Song)

End Class
