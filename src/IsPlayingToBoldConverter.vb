' Turns a Boolean playing flag into a font-weight string for WPF bindings: True gives "bold", and
' anything CBool reads as False gives "normal"; conversion only runs from source to target.
Imports System.Windows.Data
Imports System.Globalization

Public Class IsPlayingToBoldConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return IIf(CBool(value), "bold", "normal")
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
