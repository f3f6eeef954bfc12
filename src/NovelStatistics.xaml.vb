' Shows statistics for the open project and lets the user reach its edit windows. On load, the
' list of open edit windows is rebuilt from the project, and a BackgroundWorker is started with
' the project as its argument. Its DoWork counts records, stories, branch stories, manuscript
' characters, volumes and published and unpublished chapters from the project's index XML, and the
' completion handler writes those counts into text blocks. While a count runs, LoadingButton1 is
' enabled, and the completion handler disables it on both success and error. A right-click or
' hovering the mouse over the menu animates a menu bar that offers full screen, minimize and
' close.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports <xmlns:pj="http://www.author.com/project">
Imports <xmlns:ri="http://www.author.com/recordsindex">
Imports <xmlns:si="http://www.author.com/storyindex">
Imports <xmlns:pb="http://www.author.com/publish">
''' <summary>
''' NovelStatistics.xaml 的交互逻辑
''' </summary>
Public Class NovelStatistics

    ''' <summary>
    ''' 窗口处于全屏状态
    ''' </summary>
    Friend Property FullScreen As Boolean
        Set(value As Boolean)
            ' Only a real change does anything, so the constructor's first call with False leaves
            ' the window untouched.
            If Not _FullScreen = value Then
                If value Then  '全屏
                    ' A window that is already maximized is minimized first, so the later
                    ' Maximized assignment is an actual state change and re-maximizes the window
                    ' borderless over the whole screen.
                    If WindowState = Windows.WindowState.Maximized Then
                        WindowState = Windows.WindowState.Minimized
                    End If
                    WindowStyle = Windows.WindowStyle.None
                    ResizeMode = Windows.ResizeMode.NoResize
                    WindowState = Windows.WindowState.Maximized
                Else '不是全屏
                    WindowStyle = Windows.WindowStyle.SingleBorderWindow
                    ResizeMode = Windows.ResizeMode.CanResizeWithGrip
                    WindowState = Windows.WindowState.Normal
                End If
                _FullScreen = value
                ' The choice is saved to settings, so the next window opens in the same mode.
                My.Settings.WorkingAreaFullScreen = value
            End If
        End Set
        Get
            Return _FullScreen
        End Get
    End Property
    Dim _FullScreen As Boolean
    Dim WithEvents DataBackgroundWorker As BackgroundWorker
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        FullScreen = My.Settings.WorkingAreaFullScreen
        DataBackgroundWorker = New BackgroundWorker
        My.Application.Project.GetCoverPath
        ' This takes the first pj:Titel anywhere in the novel information; First throws if there
        ' is none.
        NovelTitel.Text = My.Application.Project.GetNovelInformationSources...<pj:Titel>.First.Value
        My.Application.SetFont(Me)
    End Sub
    Private Sub ReloadallData()
        Dim editWindows = My.Application.Project.GetAllEditWindow
        Dim fileList As XElement = <v></v>
        ' Each window becomes <e c="FileCode">header</e>, sorted by file code; the click handler
        ' on a list item reads the c attribute back.
        For Each i In From t In editWindows Order By t.FileCode Select <e c=<%= t.FileCode %>><%= t.FileHeaderText %></e>
            fileList.Add(i)
        Next
        editfile_xes = fileList
        OpenFileListBox.DataContext = fileList
    End Sub
#Region "数据统计"

    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)
        ReloadallData()
        StartToStates()
    End Sub
    ''' <summary>
    ''' Activated fires every time the window gains focus, so the list follows windows opened or
    ''' closed elsewhere.
    ''' </summary>
    Private Sub Window_Active_1(sender As Object, e As EventArgs) Handles Me.Activated
        ReloadallData() '重新载入窗口数据
    End Sub
    Private Sub StartToStates()
        ' A click while a count runs is ignored rather than starting a second run.
        If Not DataBackgroundWorker.IsBusy Then
            ' The enabled button acts as a busy indicator until the completion handler disables
            ' it.
            LoadingButton1.IsEnabled = True
            DataBackgroundWorker.RunWorkerAsync(My.Application.Project)
        End If
    End Sub
    Private editfile_xes As XElement
    ''' <summary>
    ''' 多线程数据获取
    ''' </summary>
    Private Sub DataBackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles DataBackgroundWorker.DoWork
        Dim p As Project = e.Argument
        Dim args As New NovelStatisticsBackgroundWorkerargs
        ' Any failure ends the count early and is thrown on, so the completion handler shows its
        ' error message instead of partial counts.
        Try
            ' For a project that is not open, every count stays at its default in the returned
            ' args.
            If p.HaveOpened Then
                Dim xe As XElement
                Dim xes As IEnumerable(Of XElement)
                '读取所有记录
                xe = p.RecordsIndexXESources
                args.RecordsCount = xe...<ri:r>.Count
                '读取所有故事
                xe = p.StoryIndexXESources
                ' Stories whose b attribute is "t" are branch stories; all others count as main
                ' stories, and only main stories add manuscript characters.
                xes = From t In xe...<si:s> Where Not t.@b = "t"
                args.StoriesCount = xes.Count
                args.ManuTextCount = GetStoryManuTextCount(xes, p)
                xes = From t In xe...<si:s> Where t.@b = "t"
                args.BranchStoriesCount = xes.Count
                '读取所有发布
                xe = p.PublishXESources
                args.VolumeCount = xe.Elements.Count
                ' The Publish attribute string converts to Boolean, so published and unpublished
                ' chapters split on the same attribute.
                xes = From s In xe...<pb:Chapter> Where s.@Publish
                args.PublishChapterCount = xes.Count
                args.PublishCount = GetPublishTextCount(xes)
                xes = From s In xe...<pb:Chapter> Where Not CBool(s.@Publish)
                args.UnpublishChapterCount = xes.Count
                args.UnpublishCount = GetPublishTextCount(xes)
                ' Chapter totals are sums of the two halves, e.g. 3 published plus 2 unpublished
                ' gives 5 chapters.
                args.ChapterCount = args.UnpublishChapterCount + args.PublishChapterCount
                args.ChapterTextCount = args.PublishCount + args.UnpublishCount
            End If
        Catch ex As Exception
            Throw
        End Try
        e.Result = args
    End Sub
    ''' <summary>
    ''' 多线程数据获取完成后
    ''' </summary>
    Private Sub DataBackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles DataBackgroundWorker.RunWorkerCompleted
        Try
            Me.Dispatcher.Invoke(
                Sub()
                    ' Reading e.Result rethrows any exception raised in DoWork, which sends
                    ' control to the Catch below.
                    Dim re As NovelStatisticsBackgroundWorkerargs = e.Result
                    RecordsCountText.Text = re.RecordsCount
                    StoriesCountText.Text = re.StoriesCount
                    BranchStoriesCountText.Text = re.BranchStoriesCount
                    ManuTextCount.Text = re.ManuTextCount
                    VolumeCountText.Text = re.VolumeCount
                    ChapterCountText.Text = re.ChapterCount
                    ChapterTextCountText.Text = re.ChapterTextCount
                    PublishChapterCount.Text = re.PublishChapterCount
                    PublishCount.Text = re.PublishCount
                    UnpublishChapterCount.Text = re.UnpublishChapterCount
                    UnpublishCount.Text = re.UnpublishCount
                    LoadingButton1.IsEnabled = False
                End Sub)
        Catch ex As Exception
            Me.Dispatcher.Invoke(
                Sub()
                    DialoadFunction.MsgBox("统计出错", False, False)
                    LoadingButton1.IsEnabled = False
                End Sub)
        End Try
    End Sub
    Private Function GetStoryManuTextCount(q As IEnumerable(Of XElement), p As Project) As Object
        Dim count As Integer = 0
        For Each i In q
            ' The story id comes from the i attribute; each story's manuscript is read from
            ' manu.manux in its directory.
            Dim manupath As String = Path.Combine(p.StoryDir(CInt(i.@i.ToString), True), "manu.manux")
            Dim manux As XElement = XElement.Load(manupath)
            ' Only the last child element's text counts, e.g. a last element holding "abcde" adds
            ' 5.
            Dim text As String = manux.Elements.Last.Value
            count += text.Length
        Next
        Return count
    End Function
    Private Function GetPublishTextCount(q As IEnumerable(Of XElement)) As Object
        Dim count As Integer = 0
        For Each i In q
            ' Each chapter's Count attribute converts to Integer, e.g. counts "1200" and "800" sum
            ' to 2000.
            count += i.@Count
        Next
        Return count
    End Function
#End Region

    Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
        StartToStates()
    End Sub

    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        ' Each of these buttons opens the edit window for a fixed code and activates it.
        My.Application.Project.OpenEditWindow("LN").TryAct()
    End Sub

    Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LL").TryAct()
    End Sub

    Private Sub Button_Click_10(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LE").TryAct()
    End Sub

    Private Sub Button_Click_11(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LF").TryAct()
    End Sub

    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LP").TryAct()
    End Sub

    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        Dim lastOpenFiles = My.Application.Project.ProjectLastOpenFile
        Dim Removelist As New List(Of XElement)
        ' Every visited entry, empty ones included, is collected and removed only after the loop,
        ' so the sequence being enumerated is not changed mid-walk.
        While lastOpenFiles.MoveNext
            Dim entry As XElement
            Try
                entry = lastOpenFiles.Current
            Catch ex As Exception
                Continue While
            End Try
            If IsNothing(entry) Then
                Continue While
            End If
            If entry.Value = "" Then
            Else
                ' An entry whose story, record or chapter was deleted gives no window and is only
                ' removed.
                Dim w = My.Application.Project.OpenEditWindow(entry)
                If Not IsNothing(w) Then w.TryAct()
            End If
            Removelist.Add(entry)
        End While
        For Each i In Removelist
            i.Remove()
        Next
        ' Once the entries are removed there is nothing left to reopen, so the button is turned
        ' off.
        CType(sender, Button).IsEnabled = False
    End Sub


#Region "窗体菜单"
    ''' <summary>
    ''' 显示 菜单
    ''' </summary>
    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        ' A right-click on a TextBox is left alone so the text box keeps its own right-click
        ' behaviour.
        If TypeOf e.Source Is TextBox Then

        Else
            MainMenuShow = Not MainMenuShow
        End If
    End Sub
    Private Property MainMenuShow As Boolean
        Set(value As Boolean)
            If value Then
                ' Showing animates the menu height to 50 over 0.3 seconds, and hiding animates it
                ' to 0; the stored flag changes at once, not when the animation ends.
                Dim dba As New DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.3)))
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, dba)
            Else
                Dim dba As New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3)))
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, dba)
            End If
            _MainMenuShow = value
        End Set
        Get
            Return _MainMenuShow
        End Get
    End Property
    Dim _MainMenuShow As Boolean
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        FullScreen = Not (FullScreen)
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub MainMenu_MouseEnter_1(sender As Object, e As MouseEventArgs)
        If Not MainMenuShow Then
            MainMenuShow = True
        End If
    End Sub
    Private Sub MainMenu_MouseLeave_1(sender As Object, e As MouseEventArgs)
        If MainMenuShow Then
            MainMenuShow = False
        End If
    End Sub
#End Region

    Private Sub Grid_MouseLeftButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        ' The clicked row's DataContext is an <e> element from ReloadallData, and its c attribute
        ' is the file code of the edit window.
        Dim s As String = CType(CType(sender, Grid).DataContext, XElement).@c.ToString
        Dim ed As FileEdiWindow = My.Application.Project(s)
        ' A window closed since the list was built gives Nothing, and the click does nothing.
        If IsNothing(ed) Then

        Else
            ed.TryAct()
        End If
    End Sub
End Class
