Public Class NumericUpDown

    Public Shared ReadOnly ValueProperty As DependencyProperty = _
    DependencyProperty.Register("Value", _
    GetType(Integer), _
    GetType(NumericUpDown), _
    New PropertyMetadata(0,  _
    AddressOf ValueChangedCallBack, _
    AddressOf ValueChangecoerceValueCallback))

    Public Property Value As Integer
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal newValue As Integer)
            SetValue(ValueProperty, newValue)
        End Set
    End Property

    ''' <summary>
    ''' The text is rewritten only when its number differs from the new Value. Typed text such as
    ''' "07" is left as is when Value becomes 7. The text is compared as a Double, so a number
    ''' beyond Integer's range is replaced too.
    ''' </summary>
    Private Shared Sub ValueChangedCallBack(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim upDown As NumericUpDown = d
        Dim text As String = upDown.TextBox1.Text
        If (IsNumeric(text)) Then
            Dim newValue As Object = e.NewValue
            If (CDbl(text) <> newValue) Then
                upDown.TextBox1.Text = newValue
            End If
        Else
            upDown.TextBox1.Text = e.NewValue
        End If
    End Sub

    ''' <summary>
    ''' Clamps every Value write into MinValue..MaxValue. With Min 0 and Max 100, setting 150 stores
    ''' 100 and setting -5 stores 0.
    ''' </summary>
    Private Shared Function ValueChangecoerceValueCallback(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
        Dim upDown As NumericUpDown = d
        Dim maxValue As Integer = upDown.MaxValue
        Dim minValue As Integer = upDown.MinValue
        If (baseValue > maxValue) Then
            Return maxValue
        End If
        If (baseValue < minValue) Then
            Return minValue
        End If
        Return baseValue
    End Function

    Public Shared ReadOnly MaxValueProperty As DependencyProperty = _
    DependencyProperty.Register("MaxValue", _
     GetType(Integer), _
     GetType(NumericUpDown), _
    New PropertyMetadata(100, _
     AddressOf MaxValueChangedCallBack, _
     AddressOf MaxValueChangecoerceValueCallback))

    Public Property MaxValue As Integer
        Get
            Return GetValue(MaxValueProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When the maximum drops below the current Value, Value is pulled down to it. The reassignment
    ''' runs Value's coercion against the new limit.
    ''' </summary>
    Private Shared Sub MaxValueChangedCallBack(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim upDown As NumericUpDown = d
        If (upDown.Value > e.NewValue) Then
            upDown.Value = e.NewValue
        End If
    End Sub

    ''' <summary>
    ''' MaxValue is never allowed below MinValue. With MinValue 10, setting MaxValue to 5 stores 10.
    ''' </summary>
    Private Shared Function MaxValueChangecoerceValueCallback(ByVal d As DependencyObject, ByVal baseMaxValue As Object) As Object
        Dim upDown As NumericUpDown = d
        If (baseMaxValue < upDown.MinValue) Then
            Return upDown.MinValue
        End If
        Return baseMaxValue
    End Function

    Public Shared ReadOnly MinValueProperty As DependencyProperty = _
    DependencyProperty.Register("MinValue", _
     GetType(Integer), _
     GetType(NumericUpDown), _
    New PropertyMetadata(0, _
     AddressOf MinValueChangedCallBack, _
     AddressOf MinValueChangecoerceValueCallback))

    Public Property MinValue As Integer
        Get
            Return GetValue(MinValueProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueChangedCallBack(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim upDown As NumericUpDown = d
        If (upDown.Value < e.NewValue) Then
            upDown.Value = e.NewValue
        End If
    End Sub

    ''' <summary>
    ''' MinValue is never allowed above MaxValue, so the range MinValue..MaxValue is never empty.
    ''' </summary>
    Private Shared Function MinValueChangecoerceValueCallback(ByVal d As DependencyObject, ByVal baseMinValue As Object) As Object
        Dim upDown As NumericUpDown = d
        If (baseMinValue > upDown.MaxValue) Then
            Return upDown.MaxValue
        End If
        Return baseMinValue
    End Function
    ''' <summary>
    ''' Non-numeric text, including an empty box, is replaced by the current Value. The replacement
    ''' is numeric, so the second TextChanged it raises does nothing.
    ''' </summary>
    Private Sub TextBox1_TextChanged_1(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim box As TextBox = sender
        If (Not IsNumeric(box.Text)) Then
            box.Text = Me.Value
        End If
    End Sub
    Private Sub DecreaseButton_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        FocusTextBox()
        ' Typed text is committed first, so the step starts from the number shown.
        TextBox1_LostKeyboardFocus_1(TextBox1, Nothing)
        Value = Value - 1
    End Sub

    Private Sub IncreaseButton_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        FocusTextBox()
        TextBox1_LostKeyboardFocus_1(TextBox1, Nothing)
        Value = Value + 1
    End Sub

    ''' <summary>
    ''' The repeat buttons are not focusable, so a click leaves focus where it was. This moves
    ''' keyboard focus into TextBox1.
    ''' </summary>
    Private Sub FocusTextBox()
        MainGrid.Focusable = True
        TextBox1.Focus()
        MainGrid.Focusable = False
    End Sub

    ''' <summary>
    ''' Typed text reaches Value here, on Enter, or before a step. It is clamped to the limits as a
    ''' Double, so a number beyond Integer's range gives MaxValue or MinValue. Text that still
    ''' differs from Value afterwards, such as 150 typed while Value is already at a maximum of
    ''' 100, is replaced by Value.
    ''' </summary>
    Private Sub TextBox1_LostKeyboardFocus_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Dim box As TextBox = sender
        Dim newValue As String = box.Text
        If (IsNumeric(newValue)) Then
            Me.Value = Math.Max(MinValue, Math.Min(MaxValue, CDbl(newValue)))
            If (CDbl(newValue) <> Me.Value) Then box.Text = Me.Value
        End If
    End Sub

    Private Sub UserControl_KeyUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Arrow keys step by one from the typed number, and coercion stops the step at either
        ' limit.
        If (e.Key = Key.Up) Then
            TextBox1_LostKeyboardFocus_1(TextBox1, Nothing)
            Me.Value = Me.Value + 1
            Return
        End If
        If (e.Key = Key.Down) Then
            TextBox1_LostKeyboardFocus_1(TextBox1, Nothing)
            Me.Value = Me.Value - 1
            Return
        End If
        ' Enter commits the typed number only when the key came from a TextBox.
        If (e.Key = Key.Enter AndAlso TypeOf e.Source Is TextBox) Then
            TextBox1_LostKeyboardFocus_1(TextBox1, Nothing)
        End If
    End Sub
End Class
