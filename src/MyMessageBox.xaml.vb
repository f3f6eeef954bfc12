' Modal message dialog whose DialogResult is True for confirm and False for cancel; yesNo relabels
' both buttons as yes and no.
Imports System.Windows

Public Class MyMessageBox
    Sub New(message As String, showCancel As Boolean, yesNo As Boolean)
        InitializeComponent()
        MessageText.Text = message
        If Not showCancel Then
            ' Hidden rather than Collapsed, so the button keeps its space in the layout.
            CancelButton.Visibility = Visibility.Hidden
        End If
        If yesNo Then
            CancelButton.Content = "否"
            ConfirmButton.Content = "是"
        End If
        My.Application.SetFont(Me)
        Beep()
    End Sub
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
