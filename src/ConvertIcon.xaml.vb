Imports System.Windows

Public Class ConvertIcon
    Private Sub Hyperlink_Click_1(sender As Object, e As RoutedEventArgs)
        ' This window closes itself after opening the converter site.
        Process.Start("http://www.converticon.com/")
        Me.Close()
    End Sub

    Private Sub Hyperlink_Click_2(sender As Object, e As RoutedEventArgs)
        Process.Start("http://get.adobe.com/cn/flashplayer/")
    End Sub
End Class
