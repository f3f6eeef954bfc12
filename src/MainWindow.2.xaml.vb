Imports FontFamily = System.Windows.Media.FontFamily

Partial Public Class MainWindow

End Class
