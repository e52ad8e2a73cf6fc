Imports System.Net

Public Class CookieAwareWebClient
    Inherits WebClient

    Private cc As New CookieContainer()
    Private lastPage As String

    Private _responseUri As Uri

    Private Timer As System.Windows.Threading.DispatcherTimer
    Private _timeout As Integer = -1

    ''' <summary>
    ''' Timeout per appare ciascuna pagina web.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return _timeout
        End Get
        Set(ByVal value As Integer)
            _timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Every request shares one cookie container and sends the previously requested address as
    ''' Referer; the first request has none.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        'Puntamento by ref alla richiesta di download
        Dim request As WebRequest = MyBase.GetWebRequest(address)

        If TypeOf request Is HttpWebRequest Then
            Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
            httpRequest.CookieContainer = cc
            If lastPage IsNot Nothing Then
                httpRequest.Referer = lastPage
            End If
            'Imposta Timeout
            httpRequest.Timeout = _timeout
            ' Answers sent deflated, as the Accept-Encoding header allows, are unpacked.
            httpRequest.AutomaticDecompression = DecompressionMethods.Deflate
        End If
        ' Saved after the Referer is set, so the next request points back to this address.
        lastPage = address.ToString()

        'Ferma il timer precedente

        If Timer IsNot Nothing AndAlso Timer.IsEnabled Then
            Timer.Stop()
        End If
        'Crea timer
        If _timeout > 0 Then
            Timer = New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, _timeout)}
            AddHandler Timer.Tick, Sub() _timeoutCheck()
            Timer.Start()
        End If

        Return request
    End Function

    'Funzione che ferma il download in seguito al check del timeout
    Private Sub _timeoutCheck()
        ' Stopped and cleared on the first tick, so the timeout fires once per request.
        Timer.Stop()
        Timer = Nothing
        If IsBusy Then
            Me.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Restituisce la Url del file appena scaricato.
    ''' </summary>
    ''' <returns>Url reale del file appena scaricato</returns>
    Public Function GetResponseUri() As Uri
        Return _responseUri
    End Function

    Protected Overrides Function GetWebResponse(ByVal request As WebRequest) As WebResponse
        ' ResponseUri holds the final address after any redirects; GetResponseUri reads it.
        _responseUri = request.GetResponse().ResponseUri
        Return MyBase.GetWebResponse(request)
    End Function

    Protected Overrides Function GetWebResponse(ByVal request As WebRequest, ByVal result As IAsyncResult) As WebResponse
        ' An exception is passed on, so the completion reports it.
        _responseUri = request.GetResponse().ResponseUri
        Return MyBase.GetWebResponse(request, result)
    End Function
End Class

''' <summary>
''' Wraps one client, so it runs one download at a time; starting another cancels the current one.
''' </summary>
Public Class HttpDownloader
    Public response As String
    Public exception As Exception
    Private success As Boolean
    Private done As Boolean = False
    Private cancelled As Boolean
    Private wc As CookieAwareWebClient
    Public referer As String
    Private cookies As CookieContainer

    'The different ways to download
    Public Enum DownloadMode As Integer
        MODE_TEXT = 0
        MODE_BINARY = 1
    End Enum

    'Events
    Public Event progressChanged(ByVal percent As Integer)
    Public Event downloadCompleted(ByVal downloader As HttpDownloader)

    'Constructor
    Public Sub New()
        'Create the WebClient
        wc = New CookieAwareWebClient()
        ' Each completion handler fills exception, success and done, then raises
        ' downloadCompleted.
        AddHandler wc.DownloadProgressChanged, AddressOf _progress
        AddHandler wc.DownloadFileCompleted, AddressOf _finishedFile
        AddHandler wc.DownloadStringCompleted, AddressOf _finishedString
        AddHandler wc.UploadStringCompleted, AddressOf _finishedPost
    End Sub
    Public Function isCancelled()
        Return cancelled
    End Function
    Public Function isSuccess()
        Return success
    End Function
    Public Function getWebClientObject() As CookieAwareWebClient
        'Ritorna questo oggetto
        Return wc
    End Function
    ''' <summary>
    ''' cancelled is set only if a download was actually running.
    ''' </summary>
    Public Sub cancel()
        'Cancel, if busy
        If wc.IsBusy Then
            wc.CancelAsync
            cancelled = True
        End If
    End Sub

    'Start download
    Public Sub download(
            ByVal url As String,
            Optional ByVal mode As DownloadMode = DownloadMode.MODE_TEXT,
            Optional ByVal fileName As String = Nothing,
            Optional ByVal postData As String = Nothing)

        'Cancel, if busy
        If wc IsNot Nothing AndAlso wc.IsBusy Then
            wc.CancelAsync()
            ' The cancelled call ends with its completion, which is posted to this thread's queue, so
            ' the queue is served until that has run. The client reports not busy a moment before it
            ' takes a new call, so IsBusy is not waited on.
            While Not done
                Dim frame As New System.Windows.Threading.DispatcherFrame
                System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub() frame.Continue = False))
                System.Windows.Threading.Dispatcher.PushFrame(frame)
            End While
        End If

        ' Cleared before starting, so results of the previous call do not carry over.
        response = Nothing
        done = False
        success = False
        cancelled = False
        'Raise progressChanged Event
        RaiseEvent progressChanged(0)

        ' Set, not Add: the client keeps its headers from one call to the next.
        With wc.Headers()
            .Set(
                HttpRequestHeader.UserAgent,
                "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.1.7) Gecko/20091221 Firefox/3.5.7 GTB6 (.NET CLR 3.5.30729)")
            ' In Visual Basic a Nothing string equals "", so both skip the Referer header.
            If referer <> "" Then
                .Set(HttpRequestHeader.Referer, referer)
            End If
            .Set(HttpRequestHeader.Accept, "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8")
            .Set(HttpRequestHeader.AcceptLanguage, "en-us")
            .Set(HttpRequestHeader.AcceptEncoding, "deflate")
            .Set(HttpRequestHeader.AcceptCharset, "utf-8")
            ' The form content type is sent only for non-empty postData.
            If Not String.IsNullOrEmpty(postData) Then 'This must be a POST request
                .Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded") ' Something like that
            End If
        End With

        'to download as binary use Wc.DownloadFileAsync(url As Uri, ByVal file As String) 
        'to download as text: use DownloadStringAsync(url as Uri)
        If mode = DownloadMode.MODE_BINARY Then
            ' Binary mode saves to fileName and ignores postData.
            wc.DownloadFileAsync(New Uri(url), fileName)
        Else
            wc.Encoding = System.Text.Encoding.UTF8
            ' Nothing means GET; an empty string still goes through UploadStringAsync as a POST,
            ' without the form content type.
            If postData Is Nothing Then
                wc.DownloadStringAsync(New Uri(url))
            Else
                wc.UploadStringAsync(New Uri(url), postData)
            End If

        End If

        ' The address just requested becomes the Referer of the next call.
        referer = url
        'rivela l'inizio del download
        RaiseEvent progressChanged(0)
    End Sub

    'Called when the download progress changes
    Private Sub _progress(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        'Raise progressChanged Event
        RaiseEvent progressChanged(e.ProgressPercentage)
    End Sub
    
    'Called when the download finished (binary mode)
    Private Sub _finishedFile(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        exception = e.Error
        ' Success needs both no cancellation and no error; exception is kept either way.
        If e.Cancelled = False And e.Error Is Nothing Then
            success = True
        End If
        done = True
        RaiseEvent downloadCompleted(Me)
    End Sub

    'Called when the download finished (as string)
    Private Sub _finishedString(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs)
        exception = e.Error
        ' response is set only on success and otherwise stays Nothing from the reset.
        If e.Cancelled = False AndAlso e.Error Is Nothing Then
            response = e.Result
            success = True
        End If
        done = True
        RaiseEvent downloadCompleted(Me)
    End Sub
    Private Sub _finishedPost(ByVal sender As Object, ByVal e As System.Net.UploadStringCompletedEventArgs)
        exception = e.Error
        If e.Cancelled = False AndAlso e.Error Is Nothing Then
            response = e.Result
            success = True
        End If
        done = True
        RaiseEvent downloadCompleted(Me)
    End Sub

End Class
