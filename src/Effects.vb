Imports System.Windows
Imports System.Windows.Media.Animation

''' <summary>
''' Fades WPF elements in or out by animating Opacity from 0 to 1 or from 1 to 0 over the given
''' seconds. When Async is False, the caller waits for that duration in a loop that keeps pumping
''' window messages.
''' </summary>
Friend Module Effects

    'Non modificare la modalita Async = True
    Private Sub Sleep(ByVal Seconds As Double)
        ' Splits Seconds into whole seconds and milliseconds, so 1.25 gives 1 s plus 250 ms.
        Dim EndTime As DateTime = Now.Add(New TimeSpan(0, 0, 0, Math.Floor(Seconds), (Seconds - Math.Floor(Seconds)) * 1000))
        Do While Now < EndTime
            ' Processes pending messages on each pass instead of blocking the thread.
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub
    Sub FadeIn(ByVal TargetObject As FrameworkElement, Optional ByVal Seconds As Double = 0.5, Optional ByVal Async As Boolean = True)
        ' With From and To both set, By has no effect.
        Dim Anim As New DoubleAnimation() With {.From = 0.0, .To = 1.0, .By = 0.1, .Duration = New Duration(TimeSpan.FromSeconds(Seconds))}
        ' From is 0, so the element starts fully transparent whatever its current opacity.
        TargetObject.BeginAnimation(FrameworkElement.OpacityProperty, Anim)
        If Async = False Then
            Sleep(Seconds)
        End If
    End Sub
    Sub FadeOut(ByVal TargetObject As FrameworkElement, Optional ByVal Seconds As Double = 0.5, Optional ByVal Async As Boolean = True)
        ' Does nothing if the element is already transparent, hidden or collapsed.
        If TargetObject.Opacity = 0 Or TargetObject.Visibility = Visibility.Hidden Or TargetObject.Visibility = Visibility.Collapsed Then Exit Sub
        Dim Anim As New DoubleAnimation() With {.From = 1.0, .To = 0.0, .By = 0.1, .Duration = New Duration(TimeSpan.FromSeconds(Seconds))}
        TargetObject.BeginAnimation(FrameworkElement.OpacityProperty, Anim)
        If Async = False Then
            ' Blocks for the same length of time as the animation.
            Sleep(Seconds)
        End If
    End Sub

End Module
