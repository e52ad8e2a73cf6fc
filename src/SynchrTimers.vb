Imports System.Windows.Threading

'Classe che permette di eseguire un Handler dopo un dato periodo di tempo, eseguita SOLO una volta, quindi no Loop.
Class DeferredCall
    Public Timer As DispatcherTimer

    Public Sub New(ByVal handler As EventHandler, ByVal msec As Integer, Optional ByVal AutoStart As Boolean = True)
        Timer = CreateTimer(msec)

        ' The caller's handler is added before onTick, so it runs, then the timer stops; Start can
        ' arm it again.
        AddHandler Timer.Tick, handler
        AddHandler Timer.Tick, Sub() Me.onTick()
        If AutoStart Then Timer.Start()
    End Sub

    Public Sub Start()
        Timer.Start()
    End Sub

    Public Sub Cancel()
        If Timer.IsEnabled Then
            Timer.Stop()
        End If
    End Sub

    Private Sub onTick()
        Timer.Stop()
    End Sub
End Class

'Classe che permette di testare se una sub / function deve essre eseguita o meno.
Class FlashBool
    Private _val As Boolean

    Public Property Value() As Boolean
        Get
            ' Reading returns the stored value and resets it to False, so only the first read
            ' after setting sees True.
            Dim wasSet As Boolean = _val
            _val = False
            Return wasSet
        End Get
        Set(ByVal value As Boolean)
            _val = value
        End Set
    End Property

    Public Sub New(Optional ByVal initValue As Boolean = True)
        _val = initValue
    End Sub

End Class
