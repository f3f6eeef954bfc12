' Modal text-input dialog: shows a prompt and a text box prefilled with the default and capped at
' the given length, and the caller reads InputText after a True DialogResult.
Imports System.Windows
Imports System.Windows.Controls

Public Class MyInputBox
    Sub New(msg As String, Optional def As String = "", Optional MaxLenth As Integer = 100)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        DetailTextBlock.Text = msg
        Textbox1.Text = def
        Textbox1.MaxLength = MaxLenth
        My.Application.SetFont(Me)
        Beep()
    End Sub
    ReadOnly Property InputText As String
        Get
            Return Textbox1.Text
        End Get
    End Property
    ''' <summary>
    ''' Confirm is enabled only while the box holds text.
    ''' </summary>
    Private Sub Textbox1_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        If Textbox1.Text = "" Then
            ConfirmButton.IsEnabled = False
        Else
            ConfirmButton.IsEnabled = True
        End If
    End Sub

    Private Sub ConfirmButton_Click_1(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
