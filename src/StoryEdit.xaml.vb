' Provides the editing window for one story: the constructor takes the story's index element,
' makes sure its folder holds the four XML files and an image subfolder, loads them, and binds
' each to one of four side-by-side pages. Paging is driven by EditStates, which slides a border
' whose width is the page index times the current page width. Edits clear the saved flag, and Save
' writes all four elements back to their files. Close records the caller's save choice in
' savestate before closing, because the Closing handler reads it to decide whether to ask, save or
' discard.
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class StoryEdit
    Inherits Window
    Implements FileEdiWindow
    ''' <summary>
    ''' Read only by Window_Closing; Close overwrites it before closing, and AskUser is the value
    ''' when the window closes another way, such as the title bar.
    ''' </summary>
    Private savestate As SaveState = SaveState.AskUser
    ''' <summary>
    ''' Set only by the Closed handler, so it stays False when Closing cancels and Close then
    ''' returns False.
    ''' </summary>
    Private _HaveSecceedCloseWindow As Boolean 'HaveSecceedCloseWindow代表是否成功关闭
    Private Storyid As Integer
    Private _FileHeaderText As String
    Private _FilePath As String
    Private _HaveSaved As Boolean 'HaveSaved代表是否已保存
    ''' <summary>
    ''' Already-saved windows are forced to NoSave, so Closing shows no prompt. MyBase.Close runs
    ''' the Closing and Closed handlers before returning, which is why the flag read afterwards
    ''' reflects the outcome.
    ''' </summary>
    Public Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        If Not HasSaved Then '还没有保存，应用用户设置
            Me.savestate = SaveState
        Else '已经保存，直接关闭
            Me.savestate = Author.SaveState.NoSave
        End If
        MyBase.Close()
        Return _HaveSecceedCloseWindow
    End Function

    ''' <summary>
    ''' Key used to register and remove this window in the project's window collection; story id 12
    ''' gives "FS12".
    ''' </summary>
    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            Return "FS" & Me.Storyid
        End Get
    End Property

    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return _FileHeaderText
        End Get
    End Property
    ''' <summary>
    ''' Keeps the stored header text and the window title identical; the header text is also what
    ''' the save prompt shows.
    ''' </summary>
    Private Sub SetFileHeaderText(t As String)
        _FileHeaderText = t
        Me.Title = t
    End Sub

    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return _FilePath
        End Get
    End Property

    Public ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            Return _HaveSaved
        End Get
    End Property

    Public ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            Return Me.IsLoaded
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless all four elements were loaded. The focus move works with
    ''' TextBox_LostKeyboardFocus_1, which pushes the pending text into the bound XML before the
    ''' files are written.
    ''' </summary>
    Public Sub Save() Implements FileEdiWindow.Save
        If Not IsNothing(InfoXes) AndAlso Not IsNothing(SummXes) AndAlso _
            Not IsNothing(ManuXes) AndAlso Not IsNothing(PropertyXes) Then
            Dim tbox = System.Windows.Input.Keyboard.FocusedElement
            If TypeOf (tbox) Is TextBox Then
                DirectCast(tbox, TextBox).MoveFocus(New System.Windows.Input.TraversalRequest(Input.FocusNavigationDirection.Next)) '最好移动一下焦点让数据源直接保存
            End If
            InfoXes.Save(IO.Path.Combine(Me.FilePath, "info.manux"))
            SummXes.Save(IO.Path.Combine(Me.FilePath, "summ.manux"))
            ManuXes.Save(IO.Path.Combine(Me.FilePath, "manu.manux"))
            PropertyXes.Save(IO.Path.Combine(Me.FilePath, "property.manux"))
            ' The version editor keeps its own saved flag, so both are set together.
            _HaveSaved = True
            Me.ManuVersionEdit.HaveSave = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the window on first use, restores it from minimized to maximized or normal according
    ''' to the full-screen setting, then brings it to the front.
    ''' </summary>
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Not Me.IsLoad Then
                Me.Show()
            End If
            If Me.WindowState = Windows.WindowState.Minimized Then
                If My.Settings.MainWindowFullScreen Then
                    Me.WindowState = WindowState.Maximized
                Else
                    Me.WindowState = WindowState.Normal
                End If
            End If
            Me.Activate()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Backing field compared first so a repeated assignment leaves the window untouched.
    ''' </summary>
    Private _FullScreen As Boolean
    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            If _FullScreen = value Then
                Return
            End If
            ' Going from Maximized through Minimized makes the later assignment to Maximized a
            ' real state change, so the borderless, non-resizable window is laid out again to fill
            ' the screen.
            If value Then
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = WindowState.Minimized
                End If
                Me.WindowStyle = System.Windows.WindowStyle.None
                Me.ResizeMode = System.Windows.ResizeMode.NoResize
                Me.WindowState = WindowState.Maximized
            Else
                Me.WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
                Me.ResizeMode = System.Windows.ResizeMode.CanResizeWithGrip
                Me.WindowState = WindowState.Normal
            End If
            _FullScreen = value
        End Set
    End Property

    ''' <summary>
    ''' Width of one page, taken from MainBorder; EditStates multiplies it to get the slide offset.
    ''' </summary>
    Private _CurrentGridWidth As Double
    ''' <summary>
    ''' Every page Grid is set to the visible width and MainGrid to four times that. A zero-time
    ''' discrete key frame then snaps WidthBorder to the current page without animation; for
    ''' example, page index 2 at width 800 gives 1600.
    ''' </summary>
    Private Sub Grid_SizeChanged_1(sender As Object, e As SizeChangedEventArgs)
        _CurrentGridWidth = Me.MainBorder.ActualWidth
        For Each c In Me.MainStackPanel.Children
            If TypeOf (c) Is Grid Then
                DirectCast(c, Grid).Width = _CurrentGridWidth
            End If
        Next
        Me.MainGrid.Width = _CurrentGridWidth * 4
        Dim slide As New System.Windows.Media.Animation.DoubleAnimationUsingKeyFrames
        slide.KeyFrames.Add(New System.Windows.Media.Animation.DiscreteDoubleKeyFrame(Me.EditStates * _CurrentGridWidth, System.Windows.Media.Animation.KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(0))))
        Me.WidthBorder.BeginAnimation(Border.WidthProperty, slide)
    End Sub
    ''' <summary>
    ''' Back and forward buttons step one page and stop at the first and last page.
    ''' </summary>
    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        If Me.EditStates > StoryEditEditStates.Infomation Then
            Me.EditStates -= 1
        End If
    End Sub
    Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
        If Me.EditStates < StoryEditEditStates.propertis Then
            Me.EditStates += 1
        End If
    End Sub
    Private _EditStates As StoryEditEditStates
    ''' <summary>
    ''' Setting a page animates WidthBorder to value times page width over 0.3 s with an ease-out
    ''' spline, syncs the selector, and disables the button pointing past either end.
    ''' </summary>
    Private Property EditStates As StoryEditEditStates
        Get
            Return _EditStates
        End Get
        Set(value As StoryEditEditStates)
            Dim slide As New System.Windows.Media.Animation.DoubleAnimationUsingKeyFrames
            slide.KeyFrames.Add(New System.Windows.Media.Animation.SplineDoubleKeyFrame(value * _CurrentGridWidth, System.Windows.Media.Animation.KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(0.3)), New System.Windows.Media.Animation.KeySpline(0, 0.75, 0.25, 1)))
            Me.WidthBorder.BeginAnimation(Border.WidthProperty, slide)
            _EditStates = value
            ' Assigning SelectedIndex raises SelectedChanged; the handler below sees an equal
            ' index and does not assign again.
            Me.EditStatesShow.SelectedIndex = value
            If value = StoryEditEditStates.Infomation Then
                Me.ToLeftButton.IsEnabled = False
                If Not Me.ToRightButton.IsEnabled Then
                    Me.ToRightButton.IsEnabled = True
                End If
            ElseIf value = StoryEditEditStates.propertis Then
                Me.ToRightButton.IsEnabled = False
                If Not Me.ToLeftButton.IsEnabled Then
                    Me.ToLeftButton.IsEnabled = True
                End If
            Else
                If Not Me.ToRightButton.IsEnabled Then
                    Me.ToRightButton.IsEnabled = True
                End If
                If Not Me.ToLeftButton.IsEnabled Then
                    Me.ToLeftButton.IsEnabled = True
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lets the page selector drive paging; the inequality check stops the loop with the EditStates
    ''' setter.
    ''' </summary>
    Private Sub EditStatesShow_SelectedChanged(sender As Object, e As EventArgs) Handles EditStatesShow.SelectedChanged
        Dim selectedIndex = Me.EditStatesShow.SelectedIndex
        If selectedIndex <> EditStates Then
            Me.EditStates = selectedIndex
        End If
    End Sub

    ''' <summary>
    ''' The index entry for this story; its n attribute is the story name, read for the title and
    ''' rewritten when the name changes.
    ''' </summary>
    Private WithEvents IndexXES As XElement
    Public Sub New(index As XElement)
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Me.FullScreen = My.Settings.MainWindowFullScreen
        IndexXES = index
        ' The i attribute is the story id, used for the folder path and FileCode.
        Dim ID As Integer = CInt(index.@i) '获得目录id
        Dim FileDir As String = My.Application.Project.StoryDir(ID, True) '获得目录路径
        If Not System.IO.Directory.Exists(FileDir) Then
            System.IO.Directory.CreateDirectory(FileDir)
        End If

        ' Each missing file is created with a default skeleton before loading so the Load calls
        ' below always find a file; existing files are never overwritten.
        Dim Path As String = IO.Path.Combine(FileDir, "info.manux")
        If Not IO.File.Exists(Path) Then
            Dim x As New XElement(System.Xml.Linq.XName.[Get]("Story", "http://www.author.com/story")) '创建新目录
            x.Add(New XAttribute(System.Xml.Linq.XName.[Get]("xmlns", ""), "http://www.author.com/story"))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("Titel", "http://www.author.com/story"), "故事" & ID))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("Images", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("Detail", "http://www.author.com/story"), "故事在打开过程中遇到不存在的错误，可能是因为您意外地删除了档案却没有保存项目，或者是您直接在文件资源管理器中删除了项目文件夹的内容。现在为您创建了新的故事文件。"))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("MainLine", "http://www.author.com/story"), ""))
            x.Save(Path)
        End If

        Path = IO.Path.Combine(FileDir, "manu.manux")
        If Not IO.File.Exists(Path) Then
            ' The version file starts with a single version "0" holding creation and last-edit
            ' timestamps, a name and the notice text.
            Dim x As New XElement(System.Xml.Linq.XName.[Get]("version", "http://www.author.com/version")) '创建新目录
            x.Add(New XAttribute(System.Xml.Linq.XName.[Get]("xmlns", ""), "http://www.author.com/version"))
            Dim xtem As New XElement(System.Xml.Linq.XName.[Get]("v", "http://www.author.com/version"))
            xtem.Add(New XAttribute("v", "0"))
            xtem.Add(New XAttribute("cd", Now.ToString("yyyy年MM月dd日HH时mm分")))
            xtem.Add(New XAttribute("ld", Now.ToString))
            xtem.Add(New XAttribute("n", "初稿"))
            xtem.Add("故事在打开过程中遇到不存在的错误，可能是因为您意外地删除了档案却没有保存项目，或者是您直接在文件资源管理器中删除了项目文件夹的内容。现在为您创建了新的故事文件。")
            x.Add(xtem)
            x.Save(IO.Path.Combine(FileDir, "manu.manux"))
        End If

        Path = IO.Path.Combine(FileDir, "summ.manux")
        If Not IO.File.Exists(Path) Then
            Dim x As New XElement(System.Xml.Linq.XName.[Get]("Summ", "http://www.author.com/story")) '创建新目录
            x.Add(New XAttribute(System.Xml.Linq.XName.[Get]("xmlns", ""), "http://www.author.com/story"))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("inone", "http://www.author.com/story"), "故事在打开过程中遇到不存在的错误，可能是因为您意外地删除了档案却没有保存项目，或者是您直接在文件资源管理器中删除了项目文件夹的内容。现在为您创建了新的故事文件。"))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("mood", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("felling", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("reason", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("effect", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("favorit", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("dislike", "http://www.author.com/story"), ""))
            x.Add(New XElement(System.Xml.Linq.XName.[Get]("other", "http://www.author.com/story"), ""))
            x.Save(Path)
        End If

        Path = IO.Path.Combine(FileDir, "property.manux")
        If Not IO.File.Exists(Path) Then
            Dim x As New XElement(System.Xml.Linq.XName.[Get]("Properties", "http://www.author.com/property")) '创建新工程目录
            x.Add(New XAttribute(System.Xml.Linq.XName.[Get]("xmlns", ""), "http://www.author.com/property"))
            Dim xs As New XElement(System.Xml.Linq.XName.[Get]("P", "http://www.author.com/property"))
            xs.Add(New XAttribute(System.Xml.Linq.XName.[Get]("Name", ""), "错误说明"))
            xs.Add("档案在打开过程中遇到不存在的错误，可能是因为您意外地删除了档案却没有保存项目，或者是您直接在文件资源管理器中删除了项目文件夹的内容。现在为您创建了新的档案文件。")
            x.Add(xs)
            x.Save(Path)
        End If

        ' The image subfolder is created empty and not loaded here.
        Path = IO.Path.Combine(FileDir, "image")
        If Not IO.Directory.Exists(Path) Then
            IO.Directory.CreateDirectory(Path)
        End If

        ' Loading must follow the file-creation steps above; these elements are the live data the
        ' pages edit and Save writes.
        InfoXes = XElement.Load(IO.Path.Combine(FileDir, "info.manux"))
        SummXes = XElement.Load(IO.Path.Combine(FileDir, "summ.manux"))
        ManuXes = XElement.Load(IO.Path.Combine(FileDir, "manu.manux"))
        PropertyXes = XElement.Load(IO.Path.Combine(FileDir, "property.manux"))

        _FilePath = FileDir
        Storyid = ID
        ' The title is built from the index name; later the name TextBox keeps it in sync.
        Me.SetFileHeaderText("故事 - " & index.@n.ToString)
        ' Sets the first page and the button states before the window is shown.
        Me.EditStates = StoryEditEditStates.Infomation
        Me.ManuVersionEdit.DataContext = Me.ManuXes
        Me.NormalInfomationGrid.DataContext = Me.InfoXes
        Me.SummMainBorder.DataContext = Me.SummXes
        Me.PropertyEdit1.DataContext = PropertyXes

        My.Application.SetFont(Me)

    End Sub
    Private InfoXes As XElement
    Private SummXes As XElement
    Private ManuXes As XElement
    Private PropertyXes As XElement

    ''' <summary>
    ''' Marks the freshly loaded window as saved, clearing anything the initial bindings set while
    ''' the window was being built.
    ''' </summary>
    Private Sub StoryEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _HaveSaved = True
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        _HaveSecceedCloseWindow = True
    End Sub

    ''' <summary>
    ''' Only unsaved windows consult savestate. Cancel in the prompt returns before unregistering,
    ''' so the window stays open and listed; Save writes the files first, and NoSave closes without
    ''' writing.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not _HaveSaved Then
            Select Case Me.savestate
                Case SaveState.AskUser
                    Select Case DialoadFunction.AskSave(Me.FileHeaderText)
                        Case AskSaveResault.Cancel
                            e.Cancel = True
                            Return
                        Case AskSaveResault.Save
                            Me.Save()
                    End Select
                Case SaveState.Save
                    Me.Save()
            End Select
        End If
        My.Application.Project.RemoveWindowFromCollection(Me.FileCode)
    End Sub

    ''' <summary>
    ''' Handles keys in the editing TextBoxes.
    ''' </summary>
    Private Sub TextBox_KeyUp_1(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Input.Key = If(e.Key = Input.Key.System, e.SystemKey, e.Key)
        ' With Ctrl held, S saves and F1 to F10 store the selected text in a quick-input slot; F3
        ' gives 3 - 1 + 1 = slot 3. Without Ctrl, an F key inserts that slot's text into the
        ' sender.
        If TypeOf (sender) Is TextBox AndAlso (e.KeyboardDevice.IsKeyDown(Input.Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Input.Key.RightCtrl)) Then
            If e.Key = Input.Key.S Then
                Me.Save()
            ElseIf pressedKey >= Input.Key.F1 AndAlso pressedKey <= Input.Key.F10 Then
                My.Application.Project.SetQuickInputKey(pressedKey - Input.Key.F1 + 1, DirectCast(sender, TextBox).SelectedText)
            End If
        Else
            If pressedKey >= Input.Key.F1 AndAlso pressedKey <= Input.Key.F10 Then
                My.Application.Project.InstrQuickInput(pressedKey - Input.Key.F1 + 1, sender)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+S in the version editor saves every file, not only the version file.
    ''' </summary>
    Private Sub ManuVersionEdit_KeyUp_1(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.S AndAlso (e.KeyboardDevice.IsKeyDown(Input.Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Input.Key.RightCtrl)) Then
            Me.Save()
        End If
    End Sub

    Private Sub PropertyEdit1_KeyUp_1(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.S AndAlso (e.KeyboardDevice.IsKeyDown(Input.Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Input.Key.RightCtrl)) Then
            Me.Save()
        End If
    End Sub

    ''' <summary>
    ''' Right-clicks inside a TextBox are ignored, so only clicks elsewhere toggle the menu.
    ''' </summary>
    Private Sub MainBorder_MouseRightButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If TypeOf (e.Source) Is Controls.TextBox Then
            Return
        End If
        Me.MainMenuShow = Not Me.MainMenuShow
    End Sub

    Private _MainMenuShow As Boolean
    ''' <summary>
    ''' Shows or hides the menu by animating its height to 50 or 0 over 0.3 s; the flag changes at
    ''' once while the animation runs.
    ''' </summary>
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(value As Boolean)
            If value Then
                Me.MainMenu.BeginAnimation(Border.HeightProperty, New System.Windows.Media.Animation.DoubleAnimation(50.0, New Duration(System.TimeSpan.FromSeconds(0.3))))
            Else
                Me.MainMenu.BeginAnimation(Border.HeightProperty, New System.Windows.Media.Animation.DoubleAnimation(0.0, New Duration(System.TimeSpan.FromSeconds(0.3))))
            End If
            _MainMenuShow = value
        End Set
    End Property
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Me.FullScreen = Not Me.FullScreen
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    ''' <summary>
    ''' Goes through Close so the user is asked about unsaved changes.
    ''' </summary>
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Me.Close(SaveState.AskUser)
    End Sub

    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        Me.Save()
    End Sub

    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        My.Application.Project.CreacNewNote.TryAct()
    End Sub
    Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LL").TryAct()
    End Sub

    Private Sub Button_Click_10(sender As Object, e As RoutedEventArgs)
        My.Application.MainWindow.Activate()
    End Sub

    ''' <summary>
    ''' Handler for the story name box: each keystroke renames the index entry and retitles the
    ''' window, and marks the story unsaved.
    ''' </summary>
    Private Sub TextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        _HaveSaved = False
        IndexXES.@n = DirectCast(sender, TextBox).Text
        Me.SetFileHeaderText("故事 - " & IndexXES.@n)
    End Sub

    ''' <summary>
    ''' Pushes the TextBox text into its bound XML when focus leaves; Save relies on this by moving
    ''' focus before writing.
    ''' </summary>
    Private Sub TextBox_LostKeyboardFocus_1(sender As Object, e As KeyboardFocusChangedEventArgs)
        DirectCast(sender, TextBox).GetBindingExpression(TextBox.TextProperty).UpdateSource()
    End Sub

    ''' <summary>
    ''' Shared by the other TextBoxes; only marks the story unsaved.
    ''' </summary>
    Private Sub TextBox_TextChanged_2(sender As Object, e As TextChangedEventArgs)
        _HaveSaved = False
    End Sub

    Private Sub ManuVersionEdit_FileChanged(sender As Object, e As EventArgs) Handles ManuVersionEdit.FileChanged
        _HaveSaved = False
    End Sub

    ''' <summary>
    ''' Opens a read-only view of the first MainLine element of the info file, owned by this window
    ''' so it stays above it.
    ''' </summary>
    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        Dim x As XElement = Me.InfoXes.Elements(Namespaces.Story_Namespace.GetName("MainLine")).First
        Dim nw = New StoryEditWindowReadOnlyTextShow(x, Me.Title & " - 主线 - 只读展现")
        nw.Owner = Me
        nw.Show()
    End Sub

    ''' <summary>
    ''' Opens a read-only view of the version the editor picked, naming it by its n attribute; a
    ''' missing element opens nothing.
    ''' </summary>
    Private Sub ManuVersionEdit_OpenVersionReadOnlyWindow(sender As Object, e As OpenVersionReadOnlyWindowEventArgs) Handles ManuVersionEdit.OpenVersionReadOnlyWindow
        Dim x As XElement = e.SourceXelement
        If Not IsNothing(x) Then
            Dim nw = New StoryEditWindowReadOnlyTextShow(x, Me.Title & " - " & x.@n.ToString & "稿件 - 只读展现")
            nw.Owner = Me
            nw.Show()
        End If
    End Sub

    ''' <summary>
    ''' Property edits also mark the story unsaved, so closing prompts or saves according to
    ''' savestate.
    ''' </summary>
    Private Sub PropertyEdit1_TextBoxTextChanged(sender As Object, e As TextChangedEventArgs) Handles PropertyEdit1.TextBoxTextChanged
        _HaveSaved = False
    End Sub
End Class
