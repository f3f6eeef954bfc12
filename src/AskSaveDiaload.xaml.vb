' Modal prompt asking whether to save the named file. Each button stores its choice through
' AskSaveResault, whose setter also sets DialogResult to True, which closes a window opened with
' ShowDialog.
Imports System.Windows

Public Class AskSaveDiaload
    Private _AskSaveResault As AskSaveResault
    Property AskSaveResault As AskSaveResault
        Get
            Return _AskSaveResault
        End Get
        Set(value As AskSaveResault)
            _AskSaveResault = value
            Me.DialogResult = True
        End Set
    End Property
    Sub New(ByVal FileName As String)

        Me.InitializeComponent()
        MessageText.Text = FileName
        ' Written to the field, not the property, because the setter sets DialogResult, which
        ' throws before the window is shown. Cancel also stays the result when the window closes
        ' with no button.
        _AskSaveResault = AskSaveResault.Cancel
        My.Application.SetFont(Me)
    End Sub

    Private Sub ConfirmButton_Click_1(sender As Object, e As RoutedEventArgs)
        AskSaveResault = AskSaveResault.Save
    End Sub

    Private Sub NoSaveButton_Click_1(sender As Object, e As RoutedEventArgs)
        AskSaveResault = AskSaveResault.NoSave
    End Sub

    Private Sub CancelButton_Click_1(sender As Object, e As RoutedEventArgs)
        AskSaveResault = AskSaveResault.Cancel
    End Sub
End Class
