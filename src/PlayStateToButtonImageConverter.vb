' Chooses the button image path for a PlayState in a WPF binding: an inaccessible item shows a
' delete icon, a playing item a pause icon, and anything else a play icon.
Imports System.Windows.Data
Imports System.Globalization

Class PlayStateToButtonImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Select Case CType(value, PlayState)
            Case PlayState.NotAccessible : Return "./Images/delete.png"
            Case PlayState.Playing : Return "Images/pause_btn.png"
            ' Case Else catches Paused and any integer outside the enum, so unknown states fall
            ' back to the play icon.
            Case Else : Return "Images/play_btn.png"
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
