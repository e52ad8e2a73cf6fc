''' <summary>
''' The query box of MainWindow.
''' </summary>
Public Class MyTextBox
    Inherits System.Windows.Controls.TextBox
End Class
