' Mono's Dispatchers disturb each other's timers when tests run on several threads at once.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs this thread's Dispatcher, as the program's window does, so that timers tick and
''' WebClient events arrive on it.
''' </summary>
Friend Module Dispatching
    ''' <summary>
    ''' Lets the WebClient calls started after it report on this thread's Dispatcher.
    ''' </summary>
    Public Sub UseDispatcher()
        Threading.SynchronizationContext.SetSynchronizationContext(New DispatcherContext())
    End Sub

    ''' <summary>
    ''' Posts to this thread's Dispatcher: Mono's WindowsBase leaves DispatcherSynchronizationContext
    ''' unimplemented.
    ''' </summary>
    Private Class DispatcherContext
        Inherits Threading.SynchronizationContext
        Private ReadOnly Target As Dispatcher = Dispatcher.CurrentDispatcher

        ' At Background, as the timers and the downloader's wait post: Mono's Dispatcher marks waiting
        ' work of all priorities in one word, locked per priority, so a post at another priority from
        ' another thread can be lost and never run.
        Public Overrides Sub Post(ByVal callback As Threading.SendOrPostCallback, ByVal state As Object)
            Target.BeginInvoke(DispatcherPriority.Background, callback, state)
        End Sub
    End Class

    ''' <summary>
    ''' Pumps until done() is true or the seconds are over; returns done().
    ''' </summary>
    Public Function RunUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 20) As Boolean
        Dim limit As DateTime = Now.AddSeconds(seconds)
        Dim frame As New DispatcherFrame
        Dim check As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(10)}
        AddHandler check.Tick, Sub() frame.Continue = Not done() AndAlso Now < limit
        check.Start()
        Dispatcher.PushFrame(frame)
        check.Stop()
        Return done()
    End Function
End Module
