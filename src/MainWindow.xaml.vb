Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.Runtime.InteropServices

Class MainWindow
    Public Enum TimeDisplayModeEnum
        ''' <summary>
        ''' Tempo trascorso
        ''' </summary>
        TimeEllapsed

        ''' <summary>
        ''' Tempo rimanente
        ''' </summary>
        TimeEstimated
    End Enum

    Private Structure _CursorDragger
        Public IsDraggingNow As Boolean
    End Structure

    ''' <summary>
    ''' Blocca il riproduttore all'avvio
    ''' </summary>
    Private StopOnLoad As Object = False

    ''' <summary>
    ''' Lunghezza minima in pixel del separatore
    ''' </summary>
    Const CURSOR_START As Integer = 55

    ''' <summary>
    ''' Lunghezza massima in pixel del separatore
    ''' </summary>
    Const CURSOR_END As Integer = 610

    ''' <summary>
    ''' Offset in pixel del separatore
    ''' </summary>
    Const CURSOR_OFFSET As Integer = -10

    ''' <summary>
    ''' Oggetto che gestisce il separatore
    ''' </summary>
    Dim CursorDragger As New _CursorDragger


    Public SongList As New SongListObject
    Public PlayingSong As Song

    ''' <summary>
    ''' Oggetto del Player
    ''' </summary>
    Public WithEvents Player As New PlayerWrapper With {.PositionRefreshIntervalMs = 1000, .TimeoutMs = 10000}
    Public Service As ServiceAggregator

    Public Bookmarks As New Bookmarks
    Public Timer1 As System.Windows.Threading.DispatcherTimer
    Public Timer2 As System.Windows.Threading.DispatcherTimer
    Public TimeoutTimer As System.Windows.Threading.DispatcherTimer
    Public StopTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Oggetto di autocompletamento
    ''' </summary>
    Public AutoCompletion As DilandauAutoCompletionService
    Public SmallSpinner As ucSpinnerApple

    ''' <summary>
    ''' Indica come il tempo viene visualizzato nell'orologio
    ''' </summary>
    Public TimeDisplayMode As TimeDisplayModeEnum
    Private AllowScrollToNewItems As Boolean = False

    ''' <summary>
    ''' Blocca la progressBar durante il caricamento del brano
    ''' </summary>
    Private FreezeProgressBar As Boolean = False

    Public Sub New()
        ' Questa chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()
        ' Aggiungere eventuali inizializzazioni dopo la chiamata a InitializeComponent().

        ListView.DataContext = SongList
        AutoCompletion = New DilandauAutoCompletionService(txtQuery, lbAutoComplete)
        AddHandler AutoCompletion.ItemSelected, AddressOf Search

        ' Carica i preferiti
        Bookmarks = My.Settings.Bookmarks

        'Se il file salvato è inveto allora costruisce una nuova istanza
        If Bookmarks Is Nothing Then
            Bookmarks = New Bookmarks
        End If
    End Sub


    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearch.Click
        If txtQuery.Text.Trim = "" Then
            Exit Sub
        End If
        AllowScrollToNewItems = False
        Search(txtQuery.Text)
    End Sub

    Private Sub Search(ByVal query As String)
        ' Rebinding the list makes the search tab show results even if favourites were on screen.
        SongList.Clear()
        ListView.DataContext = SongList

        btnSearchTab.IsChecked = True
        btnBookmarkTab.IsChecked = False
        imgLoading.Visibility = Windows.Visibility.Visible
        Effects.FadeIn(imgLoading, 0.5, True)
        btnNext.IsEnabled = False

        ' The previous search's late answers must not reach the new list.
        If Service IsNot Nothing Then
            RemoveHandler Service.QueryCompleted, AddressOf SearchCompleted
            RemoveHandler Service.QueryStarted, AddressOf SearchStarted
        End If

        ' Crea un mergeresults
        Service = New ServiceAggregator

        ' Imposta gli eventi del mergeresults
        AddHandler Service.QueryCompleted, AddressOf SearchCompleted
        AddHandler Service.QueryStarted, AddressOf SearchStarted

        ' Avvia la ricerca
        Service.Query(query)
    End Sub

    Private Sub SearchStarted()
        btnNext.IsEnabled = False
    End Sub


    Private Sub SearchCompleted(ByVal sourceService As BaseService, ByVal data() As Song)
        ' Each service reports through its own call. The loading spinner is hidden only after the
        ' last active query has finished.
        If Service.GetActiveQueriesCount = 0 Then
            Effects.FadeOut(imgLoading, 0.5, True)
        End If
        ' data è null quando questo metodo viene chiamato dall'evento DonwloadFailed della classe BaseService
        ' A failed page adds no songs, but "More results" below still follows it.
        If data Is Nothing Then
            data = New Song() {}
        End If

        Dim n As Integer
        Dim i As Song
        n = SongList.Count
        ' Aggiunge gli elementi nella ListView
        For Each i In data
            ' The favourite flag is matched by URL, because the search returns new objects.
            i.Bookmarked = (Bookmarks.Search(i.Url) IsNot Nothing)
            SongList.Add(i)
        Next
        ' After "More results" the list is scrolled to the first song of the new page.
        If AllowScrollToNewItems AndAlso SongList.Count > n Then
            ListView.ScrollIntoView(SongList.Item(n))
        End If
       
        ' "More results" is enabled only after every service has answered and only if the
        ' aggregator has not reached the end.
        If Service.GetActiveQueriesCount = 0 Then
            btnNext.IsEnabled = Not Service.IsEOF
        End If
    End Sub

    Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Song As Song = CType(CType(sender, Button).DataContext, Song)
        If Song.IsPlaying Then
            PauseSong(Song)
        Else
            PlaySong(Song)
        End If
    End Sub

    Private Sub btnBigPlay_Click() Handles btnPlay.Click
        If PlayingSong IsNot Nothing Then
            If PlayingSong.IsPlaying Then
                PauseSong(PlayingSong)
            Else
                PlaySong(PlayingSong)
            End If
        ElseIf ListView.SelectedIndex > -1 Then
            ' The index comes from the list currently bound, which is either results or
            ' favourites.
            PlaySong(GetDataContext.Item(ListView.SelectedIndex))
            ' Altrimenti leggiamo la prima canzone che troviamo
            ' NOTA: non dovrebbe mai succedere
        ElseIf GetDataContext.Count > 0 Then
            PlaySong(GetDataContext.Item(0))
        End If
    End Sub


    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        If Service Is Nothing Then
            Exit Sub 'Proteggere da eccezzione non gestita
        End If
        Effects.FadeIn(imgLoading, 0.5, True)
        btnNext.IsEnabled = False
        AllowScrollToNewItems = True
        Service.More()
    End Sub


    ''' <summary>
    ''' Riproduce la canzone
    ''' </summary>
    Public Sub PlaySong(ByVal Song As Song)

        ' A saved download whose file no longer exists is forgotten, so playback falls back to the
        ' online URL.
        If Not String.IsNullOrEmpty(Song.LocalFilename) AndAlso Not IO.File.Exists(Song.LocalFilename) Then
            Song.LocalFilename = ""
        End If

        ' When Player.URL already holds Song.Url or its saved file the source is kept, so pressing
        ' play after a pause resumes the track instead of reloading it.
        If Player.URL Is Nothing OrElse (Player.URL <> Song.Url AndAlso Player.URL <> Song.LocalFilename) Then
            Player.URL = IIf(Song.LocalFilename <> "", Song.LocalFilename, Song.Url)
        End If

        lblSongTitle.Content = Song.Title
        Effects.FadeIn(lblSongTitle, 0.5, True)
        PlayingSong = Song

        ' Resetta il flag stopOnload
        StopOnLoad = False

        'avvia la canzone
        Player.Play()

        ' Rimuove il flag dalla canzone precedentemente in riproduzione
        For Each i As Song In SongList
            i.IsPlaying = False
        Next
        For Each i As Song In Bookmarks
            i.IsPlaying = False
        Next

        ' Sets il flag "playing" in modo che l'icona venga aggiornata
        Song.IsPlaying = True

        ' Cambia il pulsante in pausa
        btnPlay.Content = "pause"

        'Aggiorna la listview
        ListView.Items.Refresh()
    End Sub


    ''' <summary>
    ''' Mette in pausa la canzone
    ''' </summary>
    ''' <param name="Song">La canzone</param>
    Public Sub PauseSong(ByVal Song As Song)
        ' Mette in pausa la canzone
        Player.Pause()
        Song.IsPlaying = False

        ' Change the button state
        btnPlay.Content = "play"

        ' Nasconde lo spinner
        ShowSpinner(False)

        ' Aggiorna la grafica
        ListView.Items.Refresh()
    End Sub


    Private Sub ListView_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ListView.MouseDoubleClick
        ' Se viene fatto il doppio click fuori da una canzone, allora non fa nunlla
        Dim DataContext As SongListObject = CType(ListView.DataContext, SongListObject)
        If DataContext Is Nothing Then
            Exit Sub
        End If

        If ListView.SelectedIndex >= 0 Then
            ' This guards against a selection index that falls past the end of the bound list.
            If ListView.SelectedIndex > DataContext.Count - 1 Then
                Exit Sub
            End If
            Dim Song As Song = DataContext.Item(ListView.SelectedIndex)
            PlaySong(Song)
        End If
    End Sub


    Public Sub UpdateDownloadProgress(ByVal percent As Integer) Handles Player.OnDownloadProgressChanged
        DownloadProgress.Value = percent
    End Sub

    Public Sub UpdateCursor(Optional ByVal reset As Boolean = False) Handles Player.OnPositionChanged
        Dim percent As Double = 0
        ' While the duration is still 0 the division is skipped, and the cursor stays at the start
        ' of the track.
        If Player.GetDuration > 0 Then
            percent = Player.GetPosition / Player.GetDuration * 100
        End If

        ' The seek track is 555 pixels wide (CURSOR_END minus CURSOR_START), so each percent moves
        ' the cursor 5.55 pixels. For example, 50% gives 5.55 * 50 + 55 = 332.5 for the left
        ' margin.
        Cursor.Margin = New Thickness(5.55 * percent + CURSOR_START, Cursor.Margin.Top, Cursor.Margin.Right, Cursor.Margin.Bottom)
    End Sub


    Public Sub UpdatePlayingTime(ByVal pos As Double) Handles Player.OnTimeChanged
        Dim ts As TimeSpan

        Select Case TimeDisplayMode
            Case TimeDisplayModeEnum.TimeEllapsed
                ' The position is in seconds and is converted to milliseconds for the TimeSpan.
                ' For example, 75.4 s gives 75400 ms and shows "1:15".
                ts = New TimeSpan(0, 0, 0, 0, CInt(pos * 1000))
                lblTime.Content = ts.Minutes.ToString & ":" & ts.Seconds.ToString.PadLeft(2, "0"c)
            Case TimeDisplayModeEnum.TimeEstimated
                ' Remaining time is duration minus position. For example, 200 - 75 = 125 s shows
                ' "-2:05".
                ts = New TimeSpan(0, 0, 0, 0, CInt((Player.GetDuration - Player.GetPosition) * 1000))
                lblTime.Content = "-" & ts.Minutes.ToString & ":" & ts.Seconds.ToString.PadLeft(2, "0"c)
        End Select
    End Sub

    Public Sub ToggleTimeMode() Handles lblTime.MouseLeftButtonUp
        TimeDisplayMode = IIf(TimeDisplayMode = TimeDisplayModeEnum.TimeEllapsed, TimeDisplayModeEnum.TimeEstimated, TimeDisplayModeEnum.TimeEllapsed)
        ' The label is redrawn at once instead of waiting for the next time event.
        UpdatePlayingTime(Player.GetPosition)
    End Sub

    Public Sub StartDragCursor(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Cursor.MouseDown
        ' The flag is set before MoveCursor, so the block is placed at the press point before it
        ' becomes visible.
        CursorDragger.IsDraggingNow = True
        MoveCursor(sender, e)
        CursorDraggerBlock.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' MouseUp is also handled on LayoutRoot, so releasing the mouse anywhere in the window ends
    ''' the drag.
    ''' </summary>
    Public Sub EndDragCursor(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles LayoutRoot.MouseUp, DownloadProgress.MouseUp, Cursor.MouseUp
        If CursorDragger.IsDraggingNow = True Then
            CursorDragger.IsDraggingNow = False
            CursorDraggerBlock.Visibility = Windows.Visibility.Hidden
            ' This turns the release point into a percentage of the 555-pixel track, after the -10
            ' offset. For example, X = 287.5 gives 277.5 / 555 * 100 = 50, so playback seeks to
            ' half the duration. The value is not clamped, so releasing outside the bar gives a
            ' percentage below 0 or above 100.
            Dim percent = (e.GetPosition(DownloadProgress).X + CURSOR_OFFSET) / 555 * 100
            Player.SetPosition(Player.GetDuration / 100 * percent)
        End If
    End Sub

    Public Sub MoveCursor(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles LayoutRoot.MouseMove, DownloadProgress.MouseMove
        If CursorDragger.IsDraggingNow = True Then
            ' X relative to the progress bar becomes a window margin: X + 55 - 10. For example, X
            ' = 100 gives 145. A point outside 55..610 is ignored, so the shadow block stays at
            ' its last position inside the track.
            Dim cursorPosition As Integer = e.GetPosition(DownloadProgress).X + CURSOR_START + CURSOR_OFFSET
            If cursorPosition > CURSOR_END Or cursorPosition < CURSOR_START Then
                Exit Sub
            End If
            CursorDraggerBlock.Margin = New Thickness(cursorPosition, Cursor.Margin.Top, Cursor.Margin.Right, Cursor.Margin.Bottom)
        End If
    End Sub

    Private Sub SetPosition(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DownloadProgress.MouseUp
        If CursorDragger.IsDraggingNow = False AndAlso PlayingSong IsNot Nothing AndAlso PlayingSong.IsAccessible Then
            ' Same mapping as at the end of a drag. It runs only for a plain click and only while
            ' a song is loaded that has not been marked inaccessible by OnError.
            Dim percent = (e.GetPosition(DownloadProgress).X + CURSOR_OFFSET) / 555 * 100
            Player.SetPosition(Player.GetDuration / 100 * percent)
        End If
    End Sub

    Private Sub AutoPlayNextSong(ByVal curr As Integer)
        If btnAutoPlay.IsChecked Then
            If Not btnRandom.IsChecked Then
                ' Callers only come here when curr is below Count - 1, so curr + 1 is always in
                ' range.
                PlaySong(GetDataContext.Item(curr + 1))
            Else
                ' Rnd() is in [0, 1), so Floor(Count * Rnd()) is always a valid index from 0 to
                ' Count - 1. For example, with Count 20 and Rnd 0.37 the index is 7. The current
                ' song can be picked again.
                PlaySong(GetDataContext.Item(Math.Floor(GetDataContext.Count * Rnd())))
            End If
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClear.Click
        txtQuery.Text = ""
        txtQuery.Focus()
    End Sub

    Private Sub txtQuery_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Return Then
            Search(txtQuery.Text)
            txtQuery.MoveFocus(New Input.TraversalRequest(Input.FocusNavigationDirection.Next))
        End If
    End Sub

    Public Sub ShowSpinner(ByVal visible As Boolean)
        ' A spinner is created only when none is shown, so repeated buffering events do not stack
        ' spinners.
        If visible AndAlso imgSongLoading.Child Is Nothing Then
            SmallSpinner = New ucSpinnerApple
            SmallSpinner.HorizontalAlignment = Windows.HorizontalAlignment.Center
            SmallSpinner.VerticalAlignment = Windows.VerticalAlignment.Center
            imgSongLoading.Child = SmallSpinner
            'Mostra l'immagine
            Effects.FadeIn(SmallSpinner, 0.5, True)
        ElseIf Not visible AndAlso imgSongLoading.Child IsNot Nothing Then
            ' Nasconde l'immagine
            Effects.FadeOut(SmallSpinner, 0.5, False)
            imgSongLoading.Child = Nothing 'iif non svuota child il controllo rimane invisibile.
        End If
    End Sub


    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Save settings
        My.Settings.LastUsedQuery = txtQuery.Text
        My.Settings.Save()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        btnAutoPlay.IsChecked = My.Settings.AutoPlay
        btnRandom.IsChecked = My.Settings.RandomPlay
        txtQuery.Text = My.Settings.LastUsedQuery
    End Sub

    Private Sub Window_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' Any mouse release in the window closes the suggestion list.
        AutoCompletion.CloseSuggestionBox()
    End Sub


    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim song As Song = CType(CType(sender, Image).DataContext, Song)
        ' A song already downloaded ignores further clicks.
        If song.IsDownloaded Then
            Exit Sub
        End If
        If Not song.IsDownloading Then
            'avvia il download
            Dim dialog As New Microsoft.Win32.SaveFileDialog
            dialog.DefaultExt = ".mp3"
            dialog.FileName = RemoveInvalidPathChars(song.Title) & ".mp3"
            dialog.Filter = "MP3 file (.mp3)|*.mp3"

            Dim fileName As String

            If dialog.ShowDialog = True Then
                fileName = dialog.FileName
                ' The Image is kept on the song so the completion handler updates the button that
                ' started the download.
                song.UserData = sender
                song.LocalFilename = fileName
                AddHandler song.DownloadCompleted, AddressOf onSongDownloadCompleted
                song.Download(fileName)
                SetDownloadButtonState(CType(sender, Image), 1)
            End If

        Else
            ' chiede se annulare il download
            If MsgBox("Are you sure to cancel downloading?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then
                Exit Sub
            End If
            song.CancelDownload()
            SetDownloadButtonState(CType(sender, Image), 0)
        End If
    End Sub

    Private Sub onSongDownloadCompleted(ByVal song As Song, ByVal success As Boolean)
        ' A successful download shows the completed state (2). A failed one shows the error state
        ' (3).
        SetDownloadButtonState(CType(song.UserData, Image), IIf(success, 2, 3))
    End Sub

    Private Sub SetDownloadButtonState(ByVal _button As Image, ByVal state As Integer)
        ' States: 0 idle, 1 downloading (click to cancel), 2 completed, 3 failed.
        Select Case state
            Case 0 ' Pulsante di default
                Dim i As New BitmapImage(New Uri("pack://application:,,,/Images/download_btn.png"))
                _button.Source = i
                _button.ToolTip = "Download mp3 file"
                _button.Opacity = 0.5

            Case 1
                ' Pulsante Attivo
                Dim i As New BitmapImage(New Uri("pack://application:,,,/Images/cancel_btn.png"))
                _button.Source = i
                _button.ToolTip = "Cancel downloading"
                _button.Opacity = 0.5

            Case 2
                ' Pulsante di conclusione
                Dim i As New BitmapImage(New Uri("pack://application:,,,/Images/completed_btn.png"))
                _button.Source = i
                _button.ToolTip = "Download completed"
                _button.Opacity = 1

            Case 3
                ' Pulsante di errore
                Dim i As New BitmapImage(New Uri("pack://application:,,,/Images/error_btn.png"))
                _button.Source = i
                _button.ToolTip = "Download failed"
                _button.Opacity = 1

        End Select
    End Sub


    Private Function GetParentObject(ByVal obj As DependencyObject, Optional ByVal type As Type = Nothing) As DependencyObject
        Dim parent As DependencyObject = Windows.Media.VisualTreeHelper.GetParent(obj)

        If Not type Is Nothing Then
            ' Only an exact type match stops the walk; derived types are passed over.
            While parent.[GetType]() IsNot type
                parent = Windows.Media.VisualTreeHelper.GetParent(parent)
            End While
        End If
        Return parent
    End Function


    Private Function RemoveInvalidPathChars(ByVal path As String) As String
        ' This builds a regex character class from the escaped characters that are not allowed in
        ' a file name. Each match is replaced with a space. For example, "AC/DC: Live" becomes "AC
        ' DC  Live".
        Dim invalidReStr As String = String.Format("[{0}]", Text.RegularExpressions.Regex.Escape(New String(IO.Path.GetInvalidFileNameChars())))
        Dim reg As New Text.RegularExpressions.Regex(invalidReStr, Text.RegularExpressions.RegexOptions.Compiled Or Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.CultureInvariant)
        Return reg.Replace(path, " ")
    End Function

    Private Sub txtQuery_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtQuery.GotFocus
        ' Quando una textbox ottiene il focus allora seleziona tutto il testo
        txtQuery.SelectAll()
    End Sub

    ''' <summary>
    ''' Quando il pulsante degli autoplay viene premuto ne memorizza lo stato
    ''' </summary>
    Private Sub btnAutoPlay_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAutoPlay.Checked, btnAutoPlay.Unchecked
        ' The toggle states are saved as soon as they change, not only on close.
        My.Settings.AutoPlay = btnAutoPlay.IsChecked
        My.Settings.Save()
    End Sub

    Private Sub btnBookmark_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim song = CType(CType(sender, Image).DataContext, Song)
        If song.Bookmarked Then
            If MsgBox("Are you sure to remove this song from favorites?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then
                Exit Sub
            End If
            ' rimuove la canzone dalla lista dei preferiti
            Dim o As Song = Bookmarks.Search(song.Url)
            If o IsNot Nothing Then Bookmarks.Remove(o)
            song.Bookmarked = False
            CType(sender, Image).Source = New BitmapImage(New Uri("pack://application:,,,/Images/bookmark_off.png"))
        Else
            ' aggiunge la canzone
            Bookmarks.Add(song)
            CType(sender, Image).Source = New BitmapImage(New Uri("pack://application:,,,/Images/bookmark_on.png"))
        End If
        ' aggiorna e salva la lista dei preferiti
        My.Settings.Bookmarks = Bookmarks
        My.Settings.Save()
    End Sub

    Private Sub btnRandom_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRandom.Checked, btnRandom.Unchecked
        My.Settings.RandomPlay = btnRandom.IsChecked
        My.Settings.Save()
    End Sub


    Private Sub btnSearchTab_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSearchTab.Click
        btnBookmarkTab.IsChecked = False
        ' Clicking the tab again would uncheck it. The last line forces it back on, so one tab
        ' always stays selected.
        If btnSearchTab.IsChecked Then
            btnNext.IsEnabled = True
            ListView.DataContext = SongList
        End If
        btnSearchTab.IsChecked = True
    End Sub

    Private Sub btnBookmarkTab_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBookmarkTab.Click
        btnSearchTab.IsChecked = False
        If btnBookmarkTab.IsChecked Then
            btnNext.IsEnabled = False
            ListView.DataContext = Bookmarks
            ' The first item is fetched only when the list is not empty.
            If Bookmarks.Count > 0 Then
                ' imposta la posizione del primo elemento
                ListView.ScrollIntoView(ListView.Items.Item(0))
            End If
        End If
        btnBookmarkTab.IsChecked = True ' mentre per quando riguarda il tab dei preferiti, il tab rimane attivato quando ha il focus
    End Sub

    ' Gestisce il fallimento della canzone
    Public Sub OnError() Handles Player.OnError
        Console.WriteLine("Media Failed")
        If PlayingSong Is Nothing Then Exit Sub
        'Segnala che la canzone non è accessibile
        PlayingSong.IsAccessible = False
        'Nasconde lo spinner
        ShowSpinner(False)
        ' Aggiorna la listview in modo da mostrare che il brano non è accesso
        ListView.Items.Refresh()
        Dim idx As Integer = GetDataContext.IndexOf(PlayingSong)
        ' A song that is not in the list now shown, such as after switching tabs, or the last song
        ' in the list, pauses instead of advancing.
        If idx < 0 Or idx >= GetDataContext.Count - 1 Then
            PauseSong(PlayingSong)
        Else
            AutoPlayNextSong(idx)
        End If

    End Sub

    Public Sub OnStartBuffering() Handles Player.OnStartBuffering
        ShowSpinner(True)
    End Sub

    Public Sub OnEndBuffering() Handles Player.OnEndBuffering
        ShowSpinner(False)
    End Sub

    Public Sub OnNextSong() Handles Player.OnNextSong
        If PlayingSong Is Nothing Then
            Exit Sub
        End If

        Dim idx As Integer = GetDataContext.IndexOf(PlayingSong)
        ' Same rule as in OnError: advance only when a later item exists in the list currently
        ' shown.
        If idx < 0 Or idx >= GetDataContext.Count - 1 Then
            PauseSong(PlayingSong)
        Else
            AutoPlayNextSong(idx)
        End If
    End Sub

    Private Sub DoEvents()
        Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Recupera l'oggetto DataContext della listview
    ''' </summary>
    Private Function GetDataContext() As SongListObject
        ' Bookmarks is also bound as DataContext, so both lists must be SongListObject for this
        ' cast to hold.
        Return DirectCast(ListView.DataContext, SongListObject)
    End Function


End Class
