Imports System.Windows.Threading

''' <summary>
''' Runs this thread's Dispatcher, as the program's window does, so that timers tick and
''' WebClient events arrive on it.
''' </summary>
Friend Module Dispatching
    ''' <summary>
    ''' Lets the WebClient calls started after it report on this thread's Dispatcher.
    ''' </summary>
    Public Sub UseDispatcher()
        Threading.SynchronizationContext.SetSynchronizationContext(New DispatcherSynchronizationContext())
    End Sub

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
