' Manages the saved versions of one chapter. The versions are child elements of an XElement taken
' from the control's DataContext, and the control tracks whether the edited text has been saved.
' Adding a version finds the highest existing "v" number and asks the user which text to start
' from. It then appends an element with the next number, timestamps and a Chinese ordinal name.
' Editing the text or renaming a version clears the saved flag, which raises FileChanged. The
' other classes are WPF value converters for bindings: a top marker, chapter numbers in Arabic or
' Chinese form, visibility and enabled flags, and the ancestor path of a records-index element.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Xml.Linq
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports Named

''' <summary>
''' 一个用文件版本管理的控件，可以用来管理某一个特定章节文件的历史版本
''' </summary>
Partial Public Class VersionEdit


    ''' <summary>
    ''' 定义内部的XElement变量，以承接DataContext属性的传入变量
    ''' </summary>
    ''' <remarks></remarks>
    Dim xes As XElement

    ''' <summary>
    ''' Backing field for HaveSave. It is written directly when a new DataContext arrives, so
    ''' loading data raises no FileChanged.
    ''' </summary>
    Dim _HaveSave As Boolean

    ''' <summary>
    ''' 表示这个控件的数据是否已经保存
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property HaveSave As Boolean
        Set(value As Boolean)
            ' Returning early on an unchanged value means repeated edits raise FileChanged only
            ' once, on the first switch from saved to unsaved.
            If HaveSave = value Then Return
            _HaveSave = value
            ' Only the change to False raises FileChanged; setting True just records the state.
            If Not value Then
                RaiseEvent FileChanged(Me, New EventArgs)
                Return
            End If
        End Set
        Get
            Return _HaveSave
        End Get
    End Property
    ''' <summary>
    ''' 当文件内容被修改时触发
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Event FileChanged(sender As Object, e As EventArgs)
    Dim _ReadOnlyMost As Boolean
    ''' <summary>
    ''' Keeps TextBox1's read-only state in step. TextBox1_KeyUp_1 and TextBox1_LostKeyboardFocus_1
    ''' both check that box's IsReadOnly before acting.
    ''' </summary>
    Public Property ReadOnlyMost As Boolean
        Set(value As Boolean)
            _ReadOnlyMost = value
            TextBox1.IsReadOnly = value
        End Set
        Get
            Return _ReadOnlyMost
        End Get
    End Property
    ''' <summary>
    ''' A new DataContext counts as freshly loaded, so the saved flag is set through the field, not
    ''' the property, and no event fires.
    ''' </summary>
    Private Sub UserControl_DataContextChanged_1(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        xes = e.NewValue
        _HaveSave = True
    End Sub

    ''' <summary>
    ''' Commits a version rename when its edit box loses focus. A non-empty name is pushed to the
    ''' bound source. An empty one is thrown away by reloading the box from the source. The box is
    ''' hidden in both cases.
    ''' </summary>
    Private Sub RenameTextBox_LostKeyboardFocus_1(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Dim s As TextBox = sender
        If s.Text <> "" Then
            ' A changed name marks the story unsaved.
            If s.Text <> CType(s.DataContext, XElement).@n Then HaveSave = False
            s.GetBindingExpression(TextBox.TextProperty).UpdateSource()
        Else
            s.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
        End If
        ' Grid_MouseRightButtonUp_1 shows this box; hiding it here ends the edit.
        s.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub Button_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim vn As Integer = 0
        ' Reads the "v" attribute of every child, whatever its name, and keeps the maximum.
        ' Versions 1, 2 and 3 give 4; an empty list gives 1.
        For Each i In (From l In xes.Elements Select CInt(l.@v.ToString))
            vn = Math.Max(i, vn)
        Next
        vn += 1
        ' Numbers above 100 are refused before anything is added. Exactly 100 is allowed with a
        ' warning, and GetChinessNumberName names it "百改".
        If vn > 100 Then
            MsgBox("一份稿件修改百次，这份认真实在让人汗颜！但出于技术原因，软件也仅支持保留一百次的稿件修改记录，因而无法增加新版本！", False, False)
            Return
        ElseIf vn = 100 Then
            MsgBox("一份稿件修改百次，这份认真实在让人汗颜！但出于技术原因，软件仅支持保留一百次的稿件修改记录，这将是您最后的一个稿件版本！", False, False)
        End If
        Dim baseText As String = BaseVersionSelect()
        ' The new element stores its number in "v", a Chinese-formatted creation time in "cd", the
        ' current time in default format in "ld" and the ordinal name in "n". The chosen base text
        ' is its content.
        Dim x As New XElement(Version_Namespace + "v", New XAttribute("v", vn), New XAttribute("cd", Now.ToString("yyyy年MM月dd日HH时mm分")), New XAttribute("ld", Now.ToString), New XAttribute("n", GetChinessNumberName(vn)), baseText)
        xes.Add(x)
        ' Moves the selection to the last list item, the same item UserControl_Loaded_1 selects.
        VersionListbox.SelectedIndex = VersionListbox.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Returns the text a new version starts from. The user picks it through ComboboxDiaload, with
    ''' entry 1, "最新的版本", preselected.
    ''' </summary>
    Private Function BaseVersionSelect() As String
        Dim choice As Integer
        ' Choice 0 is an empty version and choice 1 is the latest version. Choices 2 and up list
        ' the existing versions in document order, so choice n maps to element n - 2.
        Dim choices(1) As String
        Dim i As Integer = 1
        choices(0) = "空版本"
        choices(1) = "最新的版本"
        ' Only elements named "v" in Version_Namespace are offered, while Button_Click_1 takes
        ' version numbers from all children.
        For Each xe As XElement In From l In xes.Elements(Version_Namespace + "v")
            i += 1
            ' The array grows by one per version, so with three versions it ends with five
            ' entries, indexes 0 to 4.
            ReDim Preserve choices(i)
            choices(i) = xe.@n

        Next
        choice = ComboboxDiaload("请选择作为基础版本的版本！", 1, choices)
        ' With no versions yet, the latest version is empty too.
        If choice = -1 Or choice = 0 Or Not xes.Elements(Version_Namespace + "v").Any Then
            Return ""
        ElseIf choice = 1 Then
            Return xes.Elements(Version_Namespace + "v").Last.Value
        Else
            ' Example: choosing entry 3 takes the second version element, index 1.
            Return xes.Elements(Version_Namespace + "v").ElementAt(choice - 2)
        End If
    End Function

    ''' <summary>
    ''' Right-clicking a version row shows its rename box, the grid's second child. If the box is
    ''' already showing, keyboard focus moves into it instead. Marking the event handled keeps the
    ''' click from reaching enclosing elements.
    ''' </summary>
    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim g As Grid = sender
        Dim c = g.Children(1)
        If TypeOf c Is TextBox Then
            If c.Visibility = System.Windows.Visibility.Visible Then
                Keyboard.Focus(c)
            Else
                c.Visibility = System.Windows.Visibility.Visible
            End If
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' 在文本发生改变时，取消保存标识
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TextBox1_TextChanged_1(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' Every text change goes through the HaveSave setter, so FileChanged is raised only on the
        ' first change after a save.
        HaveSave = False
    End Sub
    ''' <summary>
    ''' 在快捷键按下时，设置快速输入文字或插入快速输入文字
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TextBox1_KeyUp_1(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Key = If(e.Key = Key.System, e.SystemKey, e.Key)

        Dim s As TextBox = sender
        ' Read-only text neither stores nor inserts quick input.
        If s.IsReadOnly Then Return
        ' Maps F1 to F10 onto slots 1 to 10, so F3 gives slot 3. With either Ctrl key held, the
        ' selected text is stored in that slot; otherwise the slot's stored text is inserted into
        ' the box.
        If pressedKey >= Key.F1 And pressedKey <= Key.F10 Then
            If e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Key.RightCtrl) Then
                My.Application.Project.SetQuickInputKey(CByte(pressedKey - Key.F1 + 1), s.SelectedText)
            Else
                My.Application.Project.InstrQuickInput(CByte(pressedKey - Key.F1 + 1), s)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the edited text to the bound source when the box loses focus. This is skipped while
    ''' the box is read-only.
    ''' </summary>
    Private Sub TextBox1_LostKeyboardFocus_1(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        If Not TextBox1.IsReadOnly Then
            TextBox1.GetBindingExpression(TextBox.TextProperty).UpdateSource()
        End If
    End Sub
    ''' <summary>
    ''' 将double除10的一个整数转换成中文汉字
    ''' </summary>
    ''' <param name="i">需要转换的Integer</param>
    ''' <returns>中文汉字，如九、一十、二十七</returns>
    ''' <remarks></remarks>
    Private Function GetChinessNumberName(i As Integer) As String
        Dim l() As String = {"零", "一", "二", "三", "四", "五", "六", "七", "八", "九"}
        Dim r As String = ""
        ' Values over 100 get an empty name, and exactly 100 gets "百改". Button_Click_1 never
        ' passes a number above 100.
        If i > 100 Then Return ""
        If i = 100 Then Return "百改"
        If i < 0 Then
            Throw New Exception("系统出错！")
        End If

        ' The tens digit is written with its numeral for 2 to 9, as a bare "十" for 1, and as
        ' nothing for 0. The units digit follows unless it is zero. So 27 gives "二十七改", 10 gives
        ' "十改" and 5 gives "五改".
        Dim k As Double = Math.Floor(i / 10)
        If k >= 2 Then
            r = r & l(k) & "十"
        ElseIf k = 1 Then
            r = r & "十"
        End If

        k = i Mod 10
        If k > 0 Then r = r & l(k)
        r = r & "改"
        Return r
    End Function

    ''' <summary>
    ''' Starts with the last version selected.
    ''' </summary>
    Private Sub UserControl_Loaded_1(sender As Object, e As System.Windows.RoutedEventArgs)
        VersionListbox.SelectedIndex = VersionListbox.Items.Count - 1
    End Sub
    ''' <summary>
    ''' 当查看某一个版本时
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Event OpenVersionReadOnlyWindow(sender As Object, e As OpenVersionReadOnlyWindowEventArgs)
    Private Sub Button_Click_2(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Passes the selected list item to listeners as the version to display. With nothing
        ' selected, SourceXelement is Nothing.
        RaiseEvent OpenVersionReadOnlyWindow(Me, New OpenVersionReadOnlyWindowEventArgs With {.SourceXelement = VersionListbox.SelectedItem})
    End Sub

End Class
''' <summary>
''' 将一个布尔值转化为 空 或 【置顶】，用于人物小传
''' </summary>
''' <remarks></remarks>
<ValueConversion(GetType(Boolean), GetType(String))>
Public Class BooleanToTopString
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A value that cannot be converted to Boolean leaves isTop False, so anything but True
        ' shows no marker.
        Dim isTop As Boolean = False
        Try
            isTop = CType(value, Boolean)
        Catch ex As Exception
        End Try
        If isTop Then Return "【置顶】"
        Return ""
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
''' <summary>
''' 将一个Integer值转换为string，其中的规则应当遵循用户首选设置
''' </summary>
''' <remarks></remarks>
<ValueConversion(GetType(Integer), GetType(String))>
Public Class ChapterIntegerToStringConversion
    Implements IValueConverter

    ''' <summary>
    ''' 与转化Integer到String类型。即将英文数字转化为中文数字
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
                                ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Return Converting(value)

    End Function
    ''' <summary>
    ''' Formats a chapter number by the open project's settings. With no project open it returns
    ''' "运算溢出". With automatic chapter numbering off it returns an empty string. A value that does
    ''' not convert to Integer gives "非数字".
    ''' </summary>
    Public Shared Function Converting(value As Object)
        If My.Application.Project.HaveOpened Then
            If Not My.Application.Project.AutoChapter Then Return ""
            Dim i As Integer
            Try
                i = value
            Catch ex As Exception
                Return "非数字"
            End Try

            ' The normal and short Chinese forms are wrapped in "第…章". Any other format falls to
            ' ToAlInt, which wraps the Arabic digits the same way, so 12 gives "第12章".
            Select Case My.Application.Project.ChapterNumberFormate
                Case PublishChapterFormate.Ch_No
                    Return "第" & ToChinessNormal(i) & "章"
                Case PublishChapterFormate.Ch_Sh
                    Return "第" & ToChinessShort(i) & "章"
                Case Else
                    Return ToAlInt(i)
            End Select
        Else
            Return "运算溢出"
        End If
    End Function
    ''' <summary>
    ''' 章节序号预览控件中的 阿拉伯数字式 格式
    ''' </summary>
    ''' <param name="i">接收的Integer值</param>
    ''' <returns>返回由Integer值格式化而来的String值</returns>
    ''' <remarks></remarks>
    Public Shared Function ToAlInt(i As Integer) As String
        Return "第" & i & "章"
    End Function
    ''' <summary>
    ''' 章节序号预览控件中的 中文标准式 格式
    ''' </summary>
    ''' <param name="i">接收的Integer值</param>
    ''' <returns>返回由Integer值格式化而来的String值</returns>
    ''' <remarks></remarks>
    Public Shared Function ToChinessNormal(i As Integer) As String
        ' Spells a number up to 1,000,000 in full Chinese form. It keeps "一十" and inserts "零" for
        ' skipped places; 0, negative and larger values give an empty string. It works on the
        ' decimal string, first splitting off the part above ten thousand, then handling each
        ' place from thousands down to units.
        Dim t As String = i.ToString
        Dim r As String = ""
        Dim tlen As Integer = t.Length
        Dim l() As String = {"零", "一", "二", "三", "四", "五", "六", "七", "八", "九"}
        Dim n As Integer
        '判定数字最大取值
        If i > 1000000 Or i < 0 Then
            Return ""
        ElseIf i = 1000000 Then
            Return "一百万"
        End If
        '判定数字接收定义范围
        If tlen <= 0 Or tlen > 6 Then
            Return ""
        End If
        '分析到万
        If tlen > 4 Then
            ' The digits above the last four go through a recursive call and are followed by "万".
            ' For 10050 this gives "一万" and leaves "0050".
            r = r & ToChinessNormal(Left(t, tlen - 4)) & "万"
            t = Right(t, 4)
        End If
        '分析到千百十个
        Dim tS As String = ""
        If t.Length = 4 Then
            n = CInt(t(0).ToString)
            If Not n = 0 Then
                tS = tS & l(n) & "千"
            End If
            t = Right(t, 3)
        End If
        If t.Length = 3 Then
            n = CInt(t(0).ToString)
            If Not n = 0 Then
                tS = tS & l(n) & "百"
            End If
            t = Right(t, 2)
        End If
        If t.Length = 2 Then
            n = CInt(t(0).ToString)
            If Not n = 0 Then
                ' A "零" goes before the tens when a higher place was written and the hundreds
                ' place was zero. So 1010 gives "一千零一十", while 110 gives "一百一十".
                If Not (tS = "" OrElse tS.Last = "百") Then
                    tS = tS & "零"
                End If
                tS = tS & l(n) & "十"
            End If
            t = Right(t, 1)
        End If
        If t.Length = 1 Then
            n = CInt(t(0).ToString)
            If Not n = 0 Then
                ' A "零" goes before the units when something is already written and the last place
                ' written was not tens. So 101 gives "一百零一" and 1005 gives "一千零五".
                If Not (tS = "" OrElse tS.Last = "十" OrElse tS.Last = "零") Then
                    tS = tS & "零"
                End If
                tS = tS & l(n)
            End If
        End If
        ' From ten thousand up, a lower part under 1000 needs a linking "零": 10050 gives "一万零五十"
        ' and 10005 gives "一万零五". An all-zero lower part adds nothing, so 20000 gives "二万".
        If i >= 10000 Then
            If i Mod 10000 >= 1000 OrElse tS = "" Then
                r = r & tS
            Else
                r = r & "零" & tS
            End If
        Else
            r = tS
        End If
        Return r
    End Function
    ''' <summary>
    ''' 章节序号预览控件中的 中文简化式 格式
    ''' </summary>
    ''' <param name="i">接收的Integer值</param>
    ''' <returns>返回由Integer值格式化而来的String值</returns>
    ''' <remarks></remarks>
    Public Shared Function ToChinessShort(i As Integer) As String
        ' Short Chinese form. One to three digits are spelled with place words, with a leading "一"
        ' dropped before "百"; four to six digits are written digit by digit. Out-of-range values
        ' give an empty string, and 1,000,000 gives "百万".
        Dim r As String
        Dim nums As String = i.ToString
        Dim numlen As Integer
        Dim l() As String = {"零", "一", "二", "三", "四", "五", "六", "七", "八", "九"}
        '判定数字最大取值
        If i > 1000000 Or i < 0 Then
            Return ""
        ElseIf i = 1000000 Then
            Return "百万"
        End If
        '判定数字接收定义范围
        If nums.Length <= 0 Or nums.Length > 6 Then
            Return ""
        End If
        numlen = nums.Length
        '分析到万
        Select Case numlen
            Case 1
                r = l(CInt(nums))
            Case 2
                Dim n As Integer = CInt(nums(1).ToString)

                ' 12 gives "一十二" and 20 gives "二十"; two-digit numbers keep the leading "一".
                r = l(CInt(nums(0).ToString)) & "十" & If(n = 0, "", l(n))
            Case 3
                Dim n As Integer = CInt(nums(2).ToString)
                Dim t As Integer = CInt(nums(1).ToString)

                ' A zero tens digit gives "零" before a units digit and nothing at all before a
                ' zero: 105 becomes "百零五" and 200 becomes "二百".
                r = l(CInt(nums(0).ToString)) & "百" & If(t = 0, If(n = 0, "", "零"), l(t) & "十") & If(n = 0, "", l(n))
                ' Only the hundreds case drops a leading "一", so 115 gives "百一十五".
                If r.First = "一" Then
                    r = Mid(r, 2)
                End If
            Case Else
                ' Longer numbers swap each digit for its numeral, so 2024 gives "二零二四".
                r = nums
                For i = 0 To 9
                    r = r.Replace(i.ToString, l(i))
                Next
        End Select
        Return r
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
                                ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return 0
    End Function
End Class
''' <summary>
''' 将一个布尔值转化为可视性，“否”时不可见，用于动态显示一个空指定区域的显示与否
''' </summary>
''' <remarks></remarks>
<ValueConversion(GetType(Boolean), GetType(Visibility))>
Public Class CheckedToVisibility
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Anything that is not a Boolean is treated like False and collapses the target.
        If TypeOf (value) Is Boolean Then
            If value = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Dim myVisibility As Visibility

        'Don't try to do business when the Source is typed to something other than Visibility.
        If TypeOf (value) Is Visibility Then
            myVisibility = CType(value, Visibility)
        Else
            Return False
        End If

        ' Only Visible maps back to True; Hidden and Collapsed both give False.
        If myVisibility = Visibility.Visible Then
            Return True
        Else
            Return False
        End If

    End Function
End Class
''' <summary>
''' 将一个Listbox中指定Item的索引值转化为布尔值，用于设置控件的可用性
''' </summary>
''' <remarks></remarks>
<ValueConversion(GetType(Integer), GetType(Boolean))>
Public Class ListboxSelectindexToEnabledBoolean
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A selected index of -1 means nothing is selected, so the bound control is enabled only
        ' while an item is selected. A non-Integer value also gives False.
        If TypeOf value Is Integer Then
            If value = -1 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
''' <summary>
''' 将一个Listbox中指定Item的索引值转化为布尔值，用于设置控件的可用性
''' </summary>
''' <remarks></remarks>
<ValueConversion(GetType(Integer), GetType(Boolean))>
Public Class ListboxSelectindexToDisabledBoolean
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' For Integer values this is the reverse of ListboxSelectindexToEnabledBoolean and gives
        ' True only when nothing is selected. A non-Integer value still gives False here, not the
        ' reverse.
        If TypeOf value Is Integer Then
            If value = -1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
''' <summary>
''' 结合章节序号索引预览控件，能迅速获取某一个元素在序号索引预览控件中的全路径
''' </summary>
''' <remarks></remarks>
<ValueConversion(GetType(XElement), GetType(IEnumerable(Of XElement)))>
Public Class RecordIndexXEPath
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
        ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The Integer flags act as Booleans: 1 passes the If and 0 does not. Only an element named
        ' "i" in RecordsIndex_Namespace gets a path; anything else, Nothing included, gives
        ' Nothing.
        Dim IsParameterOk As Integer = If(IsNothing(value), 0, If(TypeOf value Is XElement, 1, 0))
        If IsParameterOk Then
            Dim element As XElement = value
            Dim IsXElementOk As Integer = If(element.Name.Namespace = RecordsIndex_Namespace, If(element.Name.LocalName = "i", 1, 0), 0)
            If IsXElementOk Then
                Dim l As New List(Of XElement)
                Dim current = element
                ' Climbs from the element through its ancestors, inserting each at the front, so
                ' the list runs from the outermost ancestor down to the element. The climb stops
                ' after adding an element whose "i" attribute is 0, or when the next parent is
                ' named "RecordsIndex", which is not added. Example: in RecordsIndex > i(i=3) >
                ' i(i=5), starting at the inner element gives [i=3, i=5].
                Do
                    l.Insert(0, current)
                    If CInt(current.@i) = 0 Then Exit Do
                    current = current.Parent
                Loop While Not current.Name.LocalName = "RecordsIndex"
                Return l
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
        ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
