' A WPF window, reached through the FileEdiWindow interface, that binds list views to the
' project's records and story indexes and refreshes them when the filler controls report a
' successful add. It can run borderless and maximized, either from the MainWindowFullScreen
' setting or when the user maximizes it. In that mode, closing first fades the main grid and lets
' a timer finish the close. A menu slides open on hover or right-click and offers the full-screen
' toggle, minimize, close, other edit windows opened by code, a new note, story-line export and
' the name tool. When the close finally goes through, the window removes itself from the project's
' collection by its FileCode.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xml.Linq

Public Class RecordsAndStoryFillWindow
    Implements FileEdiWindow

    ''' <summary>
    ''' MyBase.Close raises Closing, which in full screen cancels the first attempt, yet this still
    ''' returns True.
    ''' </summary>
    Public Overloads Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        MyBase.Close()
        Return True
    End Function

    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            Return "LF"
        End Get
    End Property

    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return "索引 - 档案与故事 - 填充模式"
        End Get
    End Property

    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            Return Me.IsLoaded
        End Get
    End Property

    ''' <summary>
    ''' Nothing is written here, and HasSaved always reports True, so callers never see unsaved
    ''' state for this window.
    ''' </summary>
    Public Sub Save() Implements FileEdiWindow.Save

    End Sub

    ''' <summary>
    ''' Shows the window if it is not loaded yet, brings it back from minimized to the state the
    ''' setting asks for, then activates it; any exception is swallowed.
    ''' </summary>
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Me.IsLoad = False Then Me.Show()
            If Me.WindowState = System.Windows.WindowState.Minimized Then
                If My.Settings.MainWindowFullScreen = True Then
                    Me.WindowState = System.Windows.WindowState.Maximized
                Else
                    Me.WindowState = System.Windows.WindowState.Normal
                End If
                '丑陋的需求
            End If
            Me.Activate()
        Catch ex As Exception

        End Try
    End Sub

    Friend Property FullScreen As Boolean
        Get
            Return Me._FullScreen
        End Get
        Set(value As Boolean)
            ' The guard keeps a repeated assignment from rerunning the style changes. _FullScreen
            ' is set before the window state changes, so the StateChanged those changes raise sees
            ' True and does not reenter.
            If Me._FullScreen <> value Then
                Me._FullScreen = value
                If value = True Then
                    '激活前台模式
                    If Me.WindowState = System.Windows.WindowState.Maximized Then
                        Me.WindowState = System.Windows.WindowState.Normal
                    End If
                    Me.WindowStyle = System.Windows.WindowStyle.None
                    Me.ResizeMode = System.Windows.ResizeMode.NoResize
                    Me.WindowState = System.Windows.WindowState.Maximized
                Else
                    '后台模式
                    Me.WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
                    Me.ResizeMode = System.Windows.ResizeMode.CanResizeWithGrip
                    Me.WindowState = System.Windows.WindowState.Normal
                End If
            End If
        End Set
    End Property
    Private _FullScreen As Boolean

    Private Sub RecordsAndStoryFillWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        ' Maximizing by any means while the setting is on promotes the window to borderless full
        ' screen.
        If Me.WindowState = System.Windows.WindowState.Maximized Then
            If Me.FullScreen = False AndAlso My.Settings.MainWindowFullScreen = True Then
                Me.FullScreen = True
            End If
        End If
    End Sub

    Private _ClosingAnimationEnabled As Boolean = False
    Private XESources As XElement

    Public Sub New()
        InitializeComponent()
        ' _FullScreen starts False, so a False setting changes nothing and the window keeps its
        ' markup style.
        Me.FullScreen = My.Settings.MainWindowFullScreen

        ' Elements.First throws if the records index has no child elements; the records list binds
        ' to that first child, while the story list binds to the whole index.
        Me.RecordsList.DataContext = My.Application.Project.RecordsIndexXESources.Elements.First
        Me.StoryList.DataContext = My.Application.Project.StoryIndexXESources

        My.Application.SetFont(Me)
    End Sub

    Private Sub Window_Closing_1(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Me.FullScreen = True Then
            ' The close runs in two passes. The first pass starts the 0.3 s fade, cancels the
            ' close and starts a 300 ms timer. The timer's Elapsed calls Close again, and that
            ' second pass goes to the removal below.
            If Me._ClosingAnimationEnabled = False Then    '动画尚未开始播放，将执行开始播放动画的操作
                '动画尚未开始，将在这里启动动画
                Me._ClosingAnimationEnabled = True
                Me.MainGrid.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(0.0, New Duration(TimeSpan.FromSeconds(0.3))))
                e.Cancel = True
                ' The timer is created once and reused on later close attempts.
                If IsNothing(Me.CloseingTimer) = True Then
                    Me.CloseingTimer = New System.Timers.Timer
                    Me.CloseingTimer.Interval = 300
                End If
                Me.CloseingTimer.Start()
                Exit Sub
            Else    '动画已开始播放，将取消播放
                ' System.Timers.Timer repeats by default, so it is stopped here before it can fire
                ' another Close.
                Me.CloseingTimer.Stop()
            End If
        End If
        ' Reached directly when not in full screen, or on the second pass after the fade.
        My.Application.Project.RemoveWindowFromCollection(Me.FileCode)
    End Sub

    Private WithEvents CloseingTimer As System.Timers.Timer
    Private Sub CloseingTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles CloseingTimer.Elapsed
        ' Elapsed fires on a thread-pool thread, so the close is marshalled onto the window's
        ' dispatcher.
        Me.Dispatcher.Invoke(New Action(AddressOf MyBase.Close))
    End Sub

    Private Sub MainGrid_MouseRightButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Right-clicks that originate inside text boxes or the two editor controls are left to
        ' them; anywhere else they toggle the menu.
        If TypeOf e.Source Is TextBox OrElse TypeOf e.Source Is RecordFillModeEdit OrElse TypeOf e.Source Is StoryFillMoeEditor Then
        Else
            Me.MainMenuShow = Not Me.MainMenuShow
        End If
    End Sub

    Private Property MainMenuShow As Boolean
        Get
            Return Me._MainMenuShow
        End Get
        Set(value As Boolean)
            ' Height is animated between 0 and 50 over 0.3 s; the flag changes as soon as the
            ' animation starts.
            If value = True Then
                Me.MainMenu.BeginAnimation(Border.HeightProperty, New DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.3))))
            Else
                Me.MainMenu.BeginAnimation(Border.HeightProperty, New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3))))
            End If
            Me._MainMenuShow = value
        End Set
    End Property
    Private _MainMenuShow As Boolean

    Private Sub MainGrid_MouseLeftButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Me.MainMenuShow = True Then
            Me.MainMenuShow = False
        End If
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Me.FullScreen = Not Me.FullScreen
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Me.WindowState = System.Windows.WindowState.Minimized
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Me.Close(Author.SaveState.NoSave)
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        ' Opens or reuses the edit window registered under this code and brings it forward.
        My.Application.Project.OpenEditWindow("LL").TryAct()
    End Sub

    Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LE").TryAct()
    End Sub

    Private Sub MainMenu_MouseLeave_1(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Me.MainMenuShow = False
    End Sub

    Private Sub MainMenu_MouseEnter_1(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Me.MainMenuShow = True
    End Sub

    '主菜单 END


    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        '新建笔记
        My.Application.Project.CreacNewNote.TryAct()
    End Sub

    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        '导出剧情线
        Dim storyIndex As XElement = My.Application.Project.StoryIndexXESources
        ' The export quits quietly if there is no story index or the save dialog returns an empty
        ' path.
        If IsNothing(storyIndex) = True Then Exit Sub
        Dim savePath As String = Author.DialoadFunction.GetRtfSavePath
        If savePath = "" Then Exit Sub
        ' The story index is passed with RTFType.StoryLine, and saving to the chosen path is
        ' started.
        Dim fileS As New asynchronousRTFS(RTFType.StoryLine, storyIndex)
        fileS.StartSave(savePath)
    End Sub

    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        '打开小工具 - 随机姓名生成器
        Dim nameToolWindow As RandomNameToolWindow = Nothing
        ' Only one name tool is kept open: an existing one is activated rather than a second being
        ' created.
        For Each win As Object In My.Application.Windows
            If TypeOf win Is RandomNameToolWindow Then
                CType(win, RandomNameToolWindow).Activate()
                Exit Sub
            End If
        Next
        nameToolWindow = New RandomNameToolWindow
        nameToolWindow.Show()
    End Sub


    Private Sub RecordFiller_SucceedToAddRecordsIndex(sender As Object, e As EventArgs) Handles RecordFiller.SucceedToAddRecordsIndex
        Me.RecordsList.ReloadData()
    End Sub

    Private Sub StoryFiller_SucceedToAddStoryIndex(sender As Object, e As EventArgs) Handles StoryFiller.SucceedToAddStoryIndex
        ' Selects group -2 on the story list after a story index is added.
        Me.StoryList.SelectGroupe(-2)
    End Sub

    Private Sub StoryFiller_SucceedToAddStory(sender As Object, e As EventArgs) Handles StoryFiller.SucceedToAddStory
        ' Makes the list box re-read its ItemsSource from the source so the newly added story
        ' shows.
        Me.StoryList.ItemListBox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End Sub

End Class
