' Modal choice dialog: shows the message over a combo box of the given options with the default
' preselected, and the caller reads SelectedIndex after it closes.
Imports System.Windows

Public Class MyComboboxDiaload
    Sub New(Message As String, defaultIndex As Integer, ByVal ParamArray Selection() As String)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        DetailTextBlock.Text = Message
        For Each Item In Selection
            Combobox1.Items.Add(Item)
        Next
        ' If setting the default index fails, the error is ignored and the dialog still opens.
        Try
            Combobox1.SelectedIndex = defaultIndex
        Catch ex As Exception
        End Try
        My.Application.SetFont(Me)
        Beep()
    End Sub
    Public ReadOnly Property SelectedIndex As Integer
        Get
            Return Combobox1.SelectedIndex
        End Get
    End Property
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' Index -1 means nothing is selected, so confirming only beeps and keeps the dialog open.
        If Combobox1.SelectedIndex <> -1 Then
            DialogResult = True
        Else
            Beep()
        End If
    End Sub
End Class
