' Runs a random-name generator window whose options all live in one XML element, which is loaded
' from a file beside the application and set as the data context. Loaded binds each numeric and
' toggle control two-way to a child element's Value, so edits go straight into that XML.
' Generating saves the XML back to the file before building the name list. A picked name goes into
' the edit box, from which it can be copied to the clipboard or stored under a quick-input key
' from F1 to F10.
Imports System.Windows
Imports System.Windows.Controls

Public Class RandomNameToolWindow
    ''' <summary>
    ''' One option tree serves the bindings, the save on generate and the argument object for
    ''' generation; it is set once, in the constructor.
    ''' </summary>
    Private xe As XElement
    Sub New()
        '最初のコンストラクト

        InitializeComponent()

        ' XElement.Load throws if the file is missing or malformed, so the window cannot be built
        ' without it.
        xe = XElement.Load(IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources\Names\LastNamed.xml"))
        Me.DataContext = xe

        My.Application.SetFont(Me)
    End Sub

    ''' <summary>
    ''' Whenever English becomes checked while CheckSexy_3 is checked, CheckSexy_1 is checked.
    ''' </summary>
    Private Sub EnglishButton_1_Checked(sender As Object, e As RoutedEventArgs) Handles EnglishButton_1.Checked
        If CheckSexy_3.IsChecked = True Then
            CheckSexy_1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' The options are written to the file first, so it holds the settings of the latest
    ''' generation; the same element then goes to RandomArgs, and the returned names become the
    ''' list's data context.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        xe.Save(IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources\Names\LastNamed.xml"))
        Dim args As New Named.RandomArgs(xe)
        '界面控件值，寄存到
        NameList.DataContext = Named.Name.RandomInput(args)

    End Sub

    Private Sub NameList_SelectionChanged_1(sender As Object, e As SelectionChangedEventArgs)
        ' SelectedItem is cast to String, so the list items must be strings; a cleared selection
        ' gives Nothing.
        EditBox.Text = CType(NameList.SelectedItem, String)
        ' Marks the routed event handled so it stops here instead of bubbling to parent handlers.
        e.Handled = True
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' SetText refuses an empty string.
        If EditBox.Text = "" Then Exit Sub
        My.Computer.Clipboard.SetText(EditBox.Text)
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' Empty text is never assigned to a key.
        If EditBox.Text = "" Then Exit Sub

        Dim i = DialoadFunction.ComboboxDiaload("选择设置到的快捷输入位：", 0, _
                                "F1", _
                                "F2", _
                                "F3", _
                                "F4", _
                                "F5", _
                                "F6", _
                                "F7", _
                                "F8", _
                                "F9", _
                                "F10")
        ' Indexes 0 to 9 stand for F1 to F10, and -1 is treated as no choice.
        If i = -1 Then Exit Sub
        ' Shifts to a 1-based key number: choosing F3 gives index 2, stored as key 3.
        i = i + 1
        My.Application.Project.SetQuickInputKey(CByte(i), EditBox.Text)

    End Sub

    ''' <summary>
    ''' Each path reads the Value of a named child in the randomnamed namespace of the data-context
    ''' element, and TwoWay writes control changes back into that XML.
    ''' </summary>
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)
        ' Limits are set before the value binds: the count stays within 1 to 80 and the repeat
        ' value within 1 to 50.
        CountUpDown.MaxValue = 80
        CountUpDown.MinValue = 1
        Dim s As New Data.Binding("Elements[{http://www.Author.com/randomnamed}Count]/Value")
        s.Mode = Data.BindingMode.TwoWay
        CountUpDown.SetBinding(NumericUpDown.ValueProperty, s)

        RepValUpDown.MaxValue = 50
        RepValUpDown.MinValue = 1
        Dim p As New Data.Binding("Elements[{http://www.Author.com/randomnamed}RepVal]/Value")
        p.Mode = Data.BindingMode.TwoWay
        RepValUpDown.SetBinding(NumericUpDown.ValueProperty, p)

        MaxLengthUpDown.MaxValue = 5
        Dim a As New Data.Binding("Value")
        a.ElementName = "MinLengthUpDown"
        a.Mode = Data.BindingMode.OneWay
        ' The lower limit of MaxLengthUpDown follows MinLengthUpDown's value, and the upper limit of
        ' MinLengthUpDown follows MaxLengthUpDown's value, so the minimum cannot pass the maximum
        ' within 1 to 5.
        MaxLengthUpDown.SetBinding(NumericUpDown.MinValueProperty, a)
        Dim b As New Data.Binding("Elements[{http://www.Author.com/randomnamed}MaxV]/Value")
        b.Mode = Data.BindingMode.TwoWay
        MaxLengthUpDown.SetBinding(NumericUpDown.ValueProperty, b)

        MinLengthUpDown.MinValue = 1
        Dim c As New Data.Binding("Value")
        c.ElementName = "MaxLengthUpDown"
        c.Mode = Data.BindingMode.OneWay
        MinLengthUpDown.SetBinding(NumericUpDown.MaxValueProperty, c)
        Dim d As New Data.Binding("Elements[{http://www.Author.com/randomnamed}MinV]/Value")
        d.Mode = Data.BindingMode.TwoWay
        MinLengthUpDown.SetBinding(NumericUpDown.ValueProperty, d)

        ' Fixed length and the selected character position use the same 1 to 5 range as the min
        ' and max lengths.
        FixedLengthUpDown.MaxValue = 5
        FixedLengthUpDown.MinValue = 1
        Dim v As New Data.Binding("Elements[{http://www.Author.com/randomnamed}Val]/Value")
        v.Mode = Data.BindingMode.TwoWay
        FixedLengthUpDown.SetBinding(NumericUpDown.ValueProperty, v)

        SelectCharAtUpDown.MaxValue = 5
        SelectCharAtUpDown.MinValue = 1
        Dim f As New Data.Binding("Elements[{http://www.Author.com/randomnamed}Select_Char_AtValue]/Value")
        f.Mode = Data.BindingMode.TwoWay
        SelectCharAtUpDown.SetBinding(NumericUpDown.ValueProperty, f)

        ' Each option control binds to the element of its own name.
        For Each o As Primitives.ToggleButton In {ChinessButton, EnglishButton_1, CheckSexy_1, CheckSexy_2, CheckSexy_3, checkbox_UsePopu, checkBox_RadomReplace,
                                                 Checkbox_ToTraditionalChiness, Checkbox_SetMaxValueOrMinValue, Q_Length, O_Length, checkBox, radioButton}
            ' The element name is the control's Name, so renaming a control in markup cuts its
            ' link to the XML.
            Dim t As New Data.Binding("Elements[{http://www.Author.com/randomnamed}" & o.Name & "]/Value")
            t.Mode = Data.BindingMode.TwoWay
            o.SetBinding(Primitives.ToggleButton.IsCheckedProperty, t)
        Next
    End Sub


End Class
