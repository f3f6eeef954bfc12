' Edits an XElement of property descriptions that arrives as DataContext, which must be in
' Namespaces.Property_Namespace or an exception is thrown. Text boxes push their text to their
' bindings on focus loss, and focusing a box selects its list item, so the delete button acts on
' the description being edited. Adding, removing or typing raises TextBoxTextChanged. Ctrl with F1
' to F10 stores the selected text in a quick-input slot, and the bare key inserts that slot.
Partial Public Class PropertyEdit
    Private Sub TextBox_LostKeyboardFocus_1(sender As System.Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Dim editBox As TextBox = sender
        ' The box's Text must have a binding here, because the source is written only at this
        ' point.
        editBox.GetBindingExpression(TextBox.TextProperty).UpdateSource()
    End Sub


    Private Sub TextBox_GotKeyboardFocus_1(sender As System.Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        If TypeOf sender Is TextBox Then
            Dim editBox As TextBox = sender
            ' Inside the item template, the box's TemplatedParent is a ContentPresenter whose
            ' TemplatedParent is the ListBoxItem. Clicking into any box therefore sets
            ' PropertyListBox.SelectedItem to that description.
            Dim dobj As DependencyObject = editBox.TemplatedParent
            If Not IsNothing(dobj) Then
                If TypeOf dobj Is ContentPresenter Then
                    Dim dobj_CP As DependencyObject = CType(dobj, ContentPresenter).TemplatedParent
                    If Not IsNothing(dobj_CP) AndAlso TypeOf dobj_CP Is ListBoxItem Then CType(dobj_CP, ListBoxItem).IsSelected = True
                End If
            End If
        End If
    End Sub

    Private WithEvents XESources As XElement

    Private Sub PropertyEdit_DataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' A Nothing DataContext is ignored, so XESources keeps the previous element.
        If Not IsNothing(e.NewValue) Then
            If TypeOf e.NewValue Is XElement Then
                Dim NewXE As XElement = e.NewValue
                If NewXE.Name.Namespace = Namespaces.Property_Namespace Then
                    XESources = NewXE
                Else
                    Throw New Exception("文件错误！")
                End If
            Else
                Throw New Exception("系统意外出错！")
            End If
        End If
    End Sub

    Private Sub Button_Click_8(sender As System.Object, e As System.Windows.RoutedEventArgs)
        XESources.Add(New XElement(Namespaces.Property_Namespace.GetName("P"), New XAttribute("Name", "描述标题")))
        ' Adding or removing a description changes no text box, so the editor is told here that
        ' the record is no longer saved.
        RaiseEvent TextBoxTextChanged(Me, Nothing)
    End Sub

    Private Sub Button_Click_9(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim SelectXE As XElement = PropertyListBox.SelectedItem
        If Not IsNothing(SelectXE) Then
            ' Only a confirmed deletion removes the element and raises the event.
            If DialoadFunction.MsgBox("确认要删除名为【" & SelectXE.@Name.ToString & "】的描述吗？", True, False) Then SelectXE.Remove() : RaiseEvent TextBoxTextChanged(Me, Nothing)
        End If
    End Sub

    Private Sub Textbox_KeyUp_1(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Key = If(e.Key = Key.System, e.SystemKey, e.Key)
        If TypeOf sender Is TextBox AndAlso (e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Key.RightCtrl)) Then
            ' F1 to F10 are consecutive Key values, so Ctrl+F3 gives slot 3 - 1 + 1 = 3.
            If pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10 Then My.Application.Project.SetQuickInputKey(CByte(pressedKey - Key.F1 + 1), DirectCast(sender, TextBox).SelectedText)
        Else
            If pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10 Then My.Application.Project.InstrQuickInput(CByte(pressedKey - Key.F1 + 1), DirectCast(sender, TextBox))
        End If
    End Sub

    Public Event TextBoxTextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

    Private Sub TextBox_TextChanged_1(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' Forwards every text change with its original sender and arguments.
        RaiseEvent TextBoxTextChanged(sender, e)
    End Sub

End Class
