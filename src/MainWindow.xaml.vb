' Main window of the writing app, which switches between a welcome section and a project section.
' The welcome section holds the history list and the open and create commands. The project section
' holds counts, the cover and tool buttons. Every open path goes through
' My.Application.Project.OpenAProject and turns the returned OpenState into a message.
' WhenProjectOpen and WhenProjectClose swap the bindings, buttons and title, and set ShowNovel,
' which cross-fades the two borders. FullScreen swaps the window chrome and mirrors its value into
' My.Settings, and closing the window asks whether to save an open, unsaved project.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports FontFamily = System.Windows.Media.FontFamily
Partial Public Class MainWindow

    ''' <summary>
    ''' Backing field for FullScreen; starts False, so the first assignment from settings is a no-op
    ''' unless the saved value is True.
    ''' </summary>
    Dim _FullScreen As Boolean
    ''' <summary>
    ''' Setting the current value returns at once, so the window state is only touched on a real
    ''' change.
    ''' </summary>
    Friend Property FullScreen() As Boolean
        Get
            Return _FullScreen
        End Get
        Set(ByVal value As Boolean)
            If _FullScreen = value Then
                Return
            End If
            If value Then
                '全屏
                If Me.WindowState = Windows.WindowState.Maximized Then
                    Me.WindowState = Windows.WindowState.Normal
                End If
                Me.WindowStyle = Windows.WindowStyle.None
                Me.ResizeMode = Windows.ResizeMode.NoResize
                Me.WindowState = Windows.WindowState.Maximized
            Else
                Me.WindowStyle = Windows.WindowStyle.SingleBorderWindow
                Me.ResizeMode = Windows.ResizeMode.CanResizeWithGrip
                Me.WindowState = Windows.WindowState.Normal
            End If
            _FullScreen = value
            ' The setting is written only when it differs, so loading it in the constructor does
            ' not write the same value back.
            If value <> My.Settings.MainWindowFullScreen Then
                My.Settings.MainWindowFullScreen = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent must run before any named control is used. If a project is already open
    ''' when the window is built, the project view is shown at once; otherwise the history list is
    ''' bound.
    ''' </summary>
    Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        FullScreen = My.Settings.MainWindowFullScreen
        '关联启动
        If My.Application.Project.HaveOpened Then
            WhenProjectOpen()
        Else
            Me.HistoryListBox.DataContext = History.Root
        End If
        My.Application.SetFont(Me)
    End Sub

    ''' <summary>
    ''' ShowNovel is set while the window is not yet loaded when called from the constructor, so the
    ''' welcome section is hidden without animation in that case.
    ''' </summary>
    Friend Sub WhenProjectOpen()
        Me.ShowNovel = True
        Dim p = My.Application.Project
        Me.ProjectBorder.DataContext = p.GetNovelInformationSources
        Me.Loadprojectinfomation()
        Me.SettingButton1.Visibility = Windows.Visibility.Collapsed
        Me.ExitButton1.Visibility = Windows.Visibility.Collapsed
        ' A missing "Titel" element makes First throw, which falls back to a fixed title; an
        ' exception from GetNovelInformationSources lands in the same fallback.
        Try
            Me.Title = p.GetNovelInformationSources.Elements(Project_Namespace.GetName("Titel")).First.Value
        Catch ex As Exception
            Me.Title = "Author - 项目"
        End Try
    End Sub
    '事件返回
    Friend Sub WhenProjectClose()
        Me.ShowNovel = False
        Me.ProjectBorder.DataContext = Nothing
        Me.HistoryListBox.DataContext = History.Root
        Me.SettingButton1.Visibility = Windows.Visibility.Visible
        Me.ExitButton1.Visibility = Windows.Visibility.Visible
        Me.Title = "Author - 您最好的写作伙伴"
    End Sub
    ''' <summary>
    ''' Does nothing without an open project. The counts are converted implicitly to text, and the
    ''' cover goes through GetImage so a changed cover file is read fresh.
    ''' </summary>
    Friend Sub Loadprojectinfomation()
        Dim p = My.Application.Project
        If Not p.HaveOpened Then
            Return
        End If
        Me.storycount.Text = p.StoryIndexCount
        Me.recordcount.Text = p.RecordsIndexCount
        Me.notecount.Text = p.notesindexCount
        Me.publishcount.Text = p.publishCount
        Dim path As String = p.GetCoverPath
        Me.CoverImage.Source = GetImage(path)
    End Sub

    Private Sub Hyperlink_Click_2(sender As Object, e As RoutedEventArgs)
        My.Computer.Clipboard.SetText("writer@mail.example")
    End Sub

    Private Sub Hyperlink_Click_3(sender As Object, e As RoutedEventArgs)
        Process.Start("http://blog.example/writer")
    End Sub

    ''' <summary>
    ''' The list is disabled while a project opens so a second entry cannot be clicked meanwhile. It
    ''' is re-enabled for every state other than Succeed. After a success it stays disabled until
    ''' ShowNovel is set back to False.
    ''' </summary>
    Private Sub HistoryButton_Click_2(sender As Object, e As RoutedEventArgs)
        HistoryListBox.IsEnabled = False
        Dim button = CType(sender, Button)
        Dim item As ListBoxItem
        Dim state As OpenState
        Dim path As String
        Try
            ' The button lives in the item's content template: its templated parent is the
            ' ContentPresenter, whose templated parent is the ListBoxItem carrying the history
            ' XElement.
            item = CType((CType(button.TemplatedParent, ContentPresenter).TemplatedParent), ListBoxItem)
            Dim entry = CType(item.DataContext, XElement)
            path = entry.Elements(History_Namespace.GetName("Path")).First.Value
            state = My.Application.Project.OpenAProject(path)
        Catch ex As Exception
            ' A broken entry or a failed open is reported as an unexpected error, and the list is
            ' enabled again below.
            state = OpenState.OpenFalse
        End Try
        Select Case state
            ' HaveOpenAnProject is treated as fatal here: a message is shown and the
            ' application-wide HaveDeadlyError flag is set.
            Case OpenState.HaveOpenAnProject
                MsgBox("系统发生严重错误，即将退出Author，您的工作可能会丢失，对此我们深表抱歉！")
                My.Application.HaveDeadlyError = True
            Case OpenState.IndexError
                MsgBox("索引文件错误！")
            Case OpenState.IsLock
                MsgBox("您已经打开了这个项目！")
            Case OpenState.NotExistFilePathOrDir
                MsgBox("找不到Author项目：" & path)
                ' A missing project is dropped from history and the list is rebound to the tree
                ' RemoveHistory returns.
                HistoryListBox.DataContext = History.RemoveHistory(path)
            Case OpenState.NotNeedFileEx
                MsgBox("指定文件不是Auhtor的项目文件！")
            Case OpenState.NotProject
                MsgBox("这不是Author的项目文件！")
            Case OpenState.NotProjectFile
                MsgBox("Author项目文件的扩展名为"".manu""，您打开的是项目内容文件！")
            Case OpenState.NotProjectPath
                MsgBox("项目文件夹不是Author的项目文件夹！")
            Case OpenState.OpenFalse
                MsgBox("遇到不可预期的错误！")
            Case OpenState.ProjectFileError
                MsgBox("项目文件损坏！")
            Case OpenState.VersionError
                MsgBox("项目版本错误！")
        End Select
        If state <> OpenState.Succeed Then
            HistoryListBox.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Turns vertical wheel motion into horizontal scrolling: with a Delta of 120 (one notch up)
    ''' the offset moves 120 units left, and a notch down moves it right.
    ''' </summary>
    Private Sub ScrollViewer_MouseWheel_1(sender As Object, e As MouseWheelEventArgs)
        WelcomeScrollView.ScrollToHorizontalOffset(WelcomeScrollView.HorizontalOffset - e.Delta)
    End Sub

    ''' <summary>
    ''' Opens a project chosen in a file dialog; unlike the history handler, exceptions from
    ''' OpenAProject are not caught here and the history list is not touched.
    ''' </summary>
    Private Sub TextBlock_MouseLeftButtonUp_2(sender As Object, e As MouseButtonEventArgs)
        Dim openprojectdiaload As New OpenFileDialog
        With openprojectdiaload
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .DefaultExt = ".manu"
            .DereferenceLinks = True
            .Filter = "Author项目文件|*.manu"
            .FilterIndex = 0
            .InitialDirectory = FileDialogCustomPlaces.Desktop.Path
            .Title = "打开Author项目"
        End With
        ' ShowDialog returns a nullable Boolean; only True (the user confirmed) leads to an open
        ' attempt.
        Select Case openprojectdiaload.ShowDialog
            Case True
                Dim filepath As String = openprojectdiaload.FileName
                Select Case My.Application.Project.OpenAProject(filepath)
                    Case OpenState.HaveOpenAnProject
                        MsgBox("系统发生严重错误，即将退出Author，您的工作可能会丢失，对此我们深表抱歉！")
                        My.Application.HaveDeadlyError = True
                    Case OpenState.IndexError
                        MsgBox("索引文件错误！")
                    Case OpenState.IsLock
                        MsgBox("您已经打开了这个项目！")
                    Case OpenState.NotExistFilePathOrDir
                        ' Drops the last five characters, the length of ".manu":
                        ' "D:\Books\Novel.manu" is reported as "D:\Books\Novel".
                        MsgBox("找不到Author项目文件夹：" & Strings.Left(filepath, filepath.Length - 5))
                    Case OpenState.NotNeedFileEx
                        MsgBox("指定文件不是Auhtor的项目文件！")
                    Case OpenState.NotProject
                        MsgBox("这不是Author的项目文件！")
                    Case OpenState.NotProjectFile
                        MsgBox("Author项目文件的扩展名为"".manu""，您打开的是项目内容文件！")
                    Case OpenState.NotProjectPath
                        MsgBox("项目文件夹不是Author的项目文件夹！")
                    Case OpenState.OpenFalse
                        MsgBox("遇到不可预期的错误！")
                    Case OpenState.ProjectFileError
                        MsgBox("项目文件损坏！")
                    Case OpenState.VersionError
                        MsgBox("项目版本错误！")
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Creates a project in a modal window, then opens the file it reports; every state other than
    ''' Succeed gives the same single message.
    ''' </summary>
    Private Sub TextBlock_MouseLeftButtonUp_3(sender As Object, e As MouseButtonEventArgs)
        Dim win = New CreatProjectWindow
        Select Case win.ShowDialog()
            Case True
                Select Case My.Application.Project.OpenAProject(win.ProjectFile)
                    Case Is <> OpenState.Succeed
                        MsgBox("打开项目失败，可能是创建项目过程中，因文件夹只读产生错误！")
                End Select
        End Select
    End Sub

    Dim _ShowNovel As Boolean
    ''' <summary>
    ''' Like FullScreen, an unchanged value returns early, so the animations only run on a real
    ''' switch.
    ''' </summary>
    Friend Property ShowNovel() As Boolean
        Get
            Return _ShowNovel
        End Get
        Set(ByVal value As Boolean)
            If value = _ShowNovel Then
                Return
            End If
            _ShowNovel = value
            If value Then
                '淡出，显示小说信息部分
                If IsLoaded Then
                    Dim Opacity1 = New System.Windows.Media.Animation.DoubleAnimation(1.0, 0.0, TimeSpan.FromSeconds(0.5))
                    Opacity1.BeginTime = New TimeSpan(0)
                    Dim ExponentialEase1 = New System.Windows.Media.Animation.ExponentialEase()
                    ExponentialEase1.EasingMode = Media.Animation.EasingMode.EaseIn
                    ExponentialEase1.Exponent = 5
                    Opacity1.EasingFunction = ExponentialEase1
                    Dim Visibility1 = New System.Windows.Media.Animation.ObjectAnimationUsingKeyFrames()
                    Visibility1.KeyFrames.Add(New System.Windows.Media.Animation.DiscreteObjectKeyFrame(Windows.Visibility.Collapsed, System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0))))
                    Visibility1.BeginTime = TimeSpan.FromSeconds(0.5)
                    WelComeBorder.BeginAnimation(UIElement.OpacityProperty, Opacity1)
                    WelComeBorder.BeginAnimation(UIElement.VisibilityProperty, Visibility1)
                Else
                    ' Animations hold their end values over local values, so any running ones are
                    ' removed first; the local Hidden and 0 then take effect at once.
                    WelComeBorder.BeginAnimation(UIElement.OpacityProperty, Nothing)
                    WelComeBorder.BeginAnimation(UIElement.VisibilityProperty, Nothing)
                    WelComeBorder.Visibility = Windows.Visibility.Hidden
                    WelComeBorder.Opacity = 0
                End If
                ' Runs in both the loaded and unloaded case: the project border becomes visible at
                ' 0.5 s and fades in from 0.5 s to 1.0 s.
                Dim Opacity = New System.Windows.Media.Animation.DoubleAnimation(0.0, 1.0, TimeSpan.FromSeconds(0.5))
                Opacity.BeginTime = TimeSpan.FromSeconds(0.5)
                Dim Visibility = New System.Windows.Media.Animation.ObjectAnimationUsingKeyFrames()
                Visibility.KeyFrames.Add(New System.Windows.Media.Animation.DiscreteObjectKeyFrame(Windows.Visibility.Visible, System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0))))
                Visibility.BeginTime = TimeSpan.FromSeconds(0.5)
                ProjectBorder.BeginAnimation(UIElement.OpacityProperty, Opacity)
                ProjectBorder.BeginAnimation(UIElement.VisibilityProperty, Visibility)
            Else
                '淡出，显示欢迎部分
                Dim Opacity1 = New System.Windows.Media.Animation.DoubleAnimation(1.0, 0.0, TimeSpan.FromSeconds(0.5))
                Opacity1.BeginTime = New TimeSpan(0)

                Dim Visibility1 = New System.Windows.Media.Animation.ObjectAnimationUsingKeyFrames()
                Visibility1.KeyFrames.Add(New System.Windows.Media.Animation.DiscreteObjectKeyFrame(Windows.Visibility.Visible, System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0))))
                Visibility1.BeginTime = TimeSpan.FromSeconds(0.5)
                Dim Opacity = New System.Windows.Media.Animation.DoubleAnimation(0.0, 1.0, TimeSpan.FromSeconds(0.5))
                Opacity.BeginTime = TimeSpan.FromSeconds(0.5)
                Dim Visibility = New System.Windows.Media.Animation.ObjectAnimationUsingKeyFrames()
                Visibility.KeyFrames.Add(New System.Windows.Media.Animation.DiscreteObjectKeyFrame(Windows.Visibility.Collapsed, System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0))))
                Visibility.BeginTime = TimeSpan.FromSeconds(0.5)
                WelComeBorder.BeginAnimation(UIElement.OpacityProperty, Opacity)
                WelComeBorder.BeginAnimation(UIElement.VisibilityProperty, Visibility1)
                ProjectBorder.BeginAnimation(UIElement.OpacityProperty, Opacity1)
                ProjectBorder.BeginAnimation(UIElement.VisibilityProperty, Visibility)
                ' Rebinding and re-enabling here undoes the disabled state left by a successful
                ' open from the history list.
                Me.HistoryListBox.DataContext = History.Root
                Me.HistoryListBox.IsEnabled = True
            End If
        End Set
    End Property


    Private Sub TextBlock_MouseLeftButtonUp_1(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub TextBlock_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)

    End Sub

    ''' <summary>
    ''' The counts and cover are reloaded after the modal dialog closes, whatever it returned, so
    ''' edits made in it show up.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim dialog As New NovelInfomationEditDiaload
        dialog.ShowDialog()
        Loadprojectinfomation()
    End Sub

    ''' <summary>
    ''' Closing with AskUser leaves the save decision to the project's own prompt.
    ''' </summary>
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        My.Application.Project.CloseProject(SaveState.AskUser)
    End Sub

    ''' <summary>
    ''' OnLoad reads the whole file during EndInit so the file is not kept open. IgnoreImageCache
    ''' makes a cover replaced at the same path load anew rather than from the image cache. The path
    ''' must be absolute, as the Uri constructor here is given no base.
    ''' </summary>
    Private Function GetImage(ByVal t As String) As ImageSource
        Dim b As New Imaging.BitmapImage
        b.BeginInit()
        b.UriSource = New Uri(t)
        b.CacheOption = Imaging.BitmapCacheOption.OnLoad
        b.CreateOptions = Imaging.BitmapCreateOptions.IgnoreImageCache
        b.EndInit()
        Return b
    End Function

    ''' <summary>
    ''' Places a desktop shortcut to the project file through the Windows Script Host COM objects.
    ''' It only runs after the icon selector returned a result other than False.
    ''' </summary>
    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        Dim w As New IconSelector
        Dim result = w.ShowDialog
        w.Close()
        If result = False Then Return

        Dim novelInfo = My.Application.Project.GetNovelInformationSources
        ' A missing Titel or Author element makes First throw, and nothing here catches it.
        Dim titel As String = novelInfo.Elements(XName.Get("Titel", "http://www.author.com/project")).First.Value
        Dim shell As New IWshRuntimeLibrary.IWshShell_Class
        Dim desktopPath As Object = shell.SpecialFolders.Item("Desktop")
        ' The shortcut is named after the novel title, with characters that a file name may not hold
        ' replaced by "_". An existing shortcut with that name is deleted first so the new one
        ' replaces it.
        Dim fileName As String = titel
        For Each c As Char In IO.Path.GetInvalidFileNameChars : fileName = fileName.Replace(c, "_"c) : Next
        Dim shortcutPath As String = CStr(desktopPath) & "\" & fileName & ".lnk"
        If System.IO.File.Exists(shortcutPath) Then
            System.IO.File.Delete(shortcutPath)
        End If
        Dim link As IWshRuntimeLibrary.IWshShortcut = CType(shell.CreateShortcut(shortcutPath), IWshRuntimeLibrary.IWshShortcut)
        With link
            .Description = "【Author 项目】" & titel & vbCrLf & novelInfo.Elements(XName.Get("Author", "http://www.author.com/project")).First.Value
            ' The icon is the cover path with its extension changed: "…\cover.png" becomes
            ' "…\cover.ico".
            .IconLocation = System.IO.Path.ChangeExtension(My.Application.Project.GetCoverPath, ".ico")
            .TargetPath = My.Application.Project.FilePath
            .WorkingDirectory = My.Application.Info.DirectoryPath
            .Save()
        End With
        MsgBox("成功放置快捷方式！")

    End Sub

    ''' <summary>
    ''' Keeps at most one of these tool windows from this button: an open one is restored if
    ''' minimized and brought forward, and only otherwise is a new one created.
    ''' </summary>
    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        For Each thing In My.Application.Windows
            If TypeOf thing Is RandomNameToolWindow Then
                With CType(thing, RandomNameToolWindow)
                    If .WindowState = WindowState.Minimized Then
                        .WindowState = WindowState.Normal
                    End If
                    .Activate()
                End With

                Return
            End If
        Next
        Dim w As New RandomNameToolWindow
        w.Show()
    End Sub

    ''' <summary>
    ''' Same single-window rule as the random name tool, applied to the statistics window.
    ''' </summary>
    Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
        For Each thing In My.Application.Windows
            If TypeOf thing Is NovelStatistics Then
                With CType(thing, NovelStatistics)
                    If .WindowState = WindowState.Minimized Then
                        .WindowState = WindowState.Normal
                    End If
                    .Activate()
                End With
                Return
            End If
        Next
        Dim w As New NovelStatistics
        w.Show()
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' The dialog returns the chosen index, with 0 preselected; indexes 0–3 match the four
        ' entries in order, and any other value opens nothing.
        Select Case ComboboxDiaload("请选择要访问的社区：", 0, {"起点作者中心", "纵横作者中心", "17K作者中心", "Author - 开发者博客"})
            Case 0
                Process.Start("http://me.qidian.com/author/authorDoor.aspx")
            Case 1
                Process.Start("http://author.zongheng.com/")
            Case 2
                Process.Start("http://www.17k.com/main-beAuthor.action")
            Case 3
                Process.Start("http://blog.example/writer")
        End Select


    End Sub

    ''' <summary>
    ''' The save prompt appears only when a project is open and unsaved. Cancel keeps the window
    ''' open by setting e.Cancel; Save and NoSave close the project with that choice before the
    ''' window closes.
    ''' </summary>
    Private Sub Window_Closing_1(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If My.Application.Project.HaveOpened AndAlso My.Application.Project.HaveSaved = False Then
            Select Case AskSave("Author项目")
                Case AskSaveResault.Save
                    My.Application.Project.CloseProject(SaveState.Save)
                Case AskSaveResault.NoSave
                    My.Application.Project.CloseProject(SaveState.NoSave)
                Case AskSaveResault.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Opens a new, non-modal help window on each click.
    ''' </summary>
    Private Sub Hyperlink_Click_1(sender As Object, e As RoutedEventArgs)
        Dim w As New Author.HelpWindow
        w.Show()
    End Sub

    Private Sub SettingButton1_Click_1(sender As Object, e As RoutedEventArgs)
        My.Application.SetAuthor()
    End Sub

    Private Sub HelpButton1_Click_1(sender As Object, e As RoutedEventArgs)

        Dim w As New Author.HelpWindow
        w.Show()
    End Sub

    ''' <summary>
    ''' Closing goes through the window's Closing event, so an unsaved project is still offered for
    ''' saving.
    ''' </summary>
    Private Sub ExitButton1_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub SaveButton1_Click_1(sender As Object, e As RoutedEventArgs)
        My.Application.Project.Save()
    End Sub

    ''' <summary>
    ''' Toggles through the FullScreen setter, which also stores the new value in the settings.
    ''' </summary>
    Private Sub FullScreenButton_Click_1(sender As Object, e As RoutedEventArgs)
        Me.FullScreen = Not Me.FullScreen
    End Sub
End Class
