' Builds a dispatcher timer ticking every msec milliseconds, returned unstarted.
Imports System.Windows.Threading

Friend Module Helpers
    Public Function CreateTimer(ByVal msec As Integer) As DispatcherTimer
        Return New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, msec)}
    End Function
End Module
