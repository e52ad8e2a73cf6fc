Public Class TimerTests
    <Fact>
    Public Sub FlashBool_OnlyTheFirstReadSeesTrue()
        Dim flag As New FlashBool
        Assert.True(flag.Value)
        Assert.False(flag.Value)
        flag.Value = True
        Assert.True(flag.Value)
        Assert.False(New FlashBool(False).Value)
    End Sub

    <Fact>
    Public Sub DeferredCall_RunsOnceAndCancelStopsIt()
        Dim calls As Integer
        Dim once As New DeferredCall(Sub() calls += 1, 100, False)
        ' Mono's timer queues a tick for each interval that passes before the Dispatcher runs, so
        ' the call is armed only once the Dispatcher is warm.
        RunUntil(Function() False, 0.1)
        once.Start()
        RunUntil(Function() False, 0.6)
        Assert.Equal(1, calls)
        Assert.False(once.Timer.IsEnabled)

        Dim cancelled As New DeferredCall(Sub() calls += 1, 200)
        cancelled.Cancel()
        RunUntil(Function() False, 0.5)
        Assert.Equal(1, calls)
    End Sub
End Class
