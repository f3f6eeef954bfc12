' A WPF control that shows and edits the quick-input text stored in the project under its IDKey,
' labelled as the matching F key. Opening the editor fills the text box and focuses it. Losing
' keyboard focus writes the text back to the project and hides the editor. While loaded, it
' listens for the project's change event and reloads its text when its own key changes.
Imports System.Windows
Imports System.Windows.Input

Public Class QuickInputControl
    ''' <summary>
    ''' The default of 1 means a control with no IDKey set is bound to F1.
    ''' </summary>
    Public Shared ReadOnly IDKeyProperty As DependencyProperty = DependencyProperty.Register("IDKey", GetType(Integer), GetType(QuickInputControl), New PropertyMetadata(1))
    Public Property IDKey As Integer
        Get
            Return CInt(MyBase.GetValue(IDKeyProperty))
        End Get
        Set(value As Integer)
            Me.SetValue(IDKeyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The value is reloaded before focusing, so the box starts with the stored text rather than an
    ''' earlier unsaved edit.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        EditBorder.Visibility = Visibility.Visible
        ReLoadInputValue()
        EditTextBox.Focusable = True
        EditTextBox.Focus()
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        EditTextBox.Focusable = False
    End Sub

    Private Sub EditTextBox_LostKeyboardFocus_1(sender As Object, e As KeyboardFocusChangedEventArgs)
        ' Every focus loss saves, whether it came from Enter, Escape or clicking elsewhere.
        My.Application.Project.SetQuickInputKey(Me.IDKey, EditTextBox.Text)
        EditBorder.Visibility = Visibility.Hidden
        ReLoadInputValue()
    End Sub

    Private Sub UserControl_Loaded_1(sender As Object, e As RoutedEventArgs)
        ' For example, IDKey 3 shows "F3".
        ButtonText.Text = "F" & Me.IDKey
        ReLoadInputValue()
        ' The handler is added on Loaded and removed on Unloaded, so the project's event stops
        ' reaching this control once it leaves the visual tree.
        AddHandler My.Application.Project.QuickStringChanged, AddressOf Project_QuickStringChanged
    End Sub

    Private Sub UserControl_Unloaded_1(sender As Object, e As RoutedEventArgs)
        RemoveHandler My.Application.Project.QuickStringChanged, AddressOf Project_QuickStringChanged
    End Sub

    Private Sub Project_QuickStringChanged(sender As Object, e As QuickInputChangedEventArgs)
        If e.Key = Me.IDKey Then ReLoadInputValue()
    End Sub

    Friend Sub ReLoadInputValue()
        Dim tempText As String
        Try
            tempText = My.Application.Project.GetInputKey(Me.IDKey)
        Catch ex As Exception
            tempText = ""
        End Try
        SnippetText.Text = tempText
        EditTextBox.Text = tempText
    End Sub

    Private Sub Confirm()
        EditTextBox.Focusable = False
    End Sub

    Private Sub EditTextBox_KeyUp_1(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Clearing Focusable takes keyboard focus away, so the LostKeyboardFocus handler saves
            ' the text.
            EditTextBox.Focusable = False
            Exit Sub

        End If
        If e.Key = Key.Escape Or e.SystemKey = Key.Escape Then
            ' Reloading before focus is lost puts the stored text back in the box, so the save
            ' that follows writes the old value and the edit is discarded.
            ReLoadInputValue()
            EditTextBox.Focusable = False
        End If
    End Sub
End Class
