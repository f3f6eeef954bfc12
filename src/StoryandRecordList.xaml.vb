' Runs a view-mode window that shows a record index and a story index side by side, with only one
' list pane expanded at a time. Hovering over an index grid sets ShowRecordOrStory, which animates
' both list widths between zero and GoldenWidth, a share of MainGrid's width recomputed on every
' resize, while _LastMovingTime lets a hover be ignored during the 300 ms animation. Full-screen
' state is kept in _FullScreen, seeded from My.Settings.MainWindowFullScreen and re-entered when
' the window is maximized. Other handlers ask My.Application.Project to create index groups,
' records and stories, open edit windows, or export the story index to RTF.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class StoryandRecordList
    Implements FileEdiWindow
    Private _FullScreen As Boolean

    ''' <summary>
    ''' Goes through the base Window.Close, so Window_Closing_1 still runs and may defer the close
    ''' while in full screen; the result is always True.
    ''' </summary>
    Public Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        MyBase.Close()
        Return True
    End Function
    ''' <summary>
    ''' Key passed to RemoveWindowFromCollection when the window finally closes.
    ''' </summary>
    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            Return "LL"
        End Get
    End Property
    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return "索引 - 档案与故事 - 检视模式"
        End Get
    End Property
    ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return ""
        End Get
    End Property
    ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Wraps WPF's IsLoaded; TryAct relies on it to decide whether Show is still needed.
    ''' </summary>
    ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            Return IsLoaded
        End Get
    End Property
    Public Sub Save() Implements FileEdiWindow.Save
    End Sub
    ''' <summary>
    ''' Shows the window if it has not loaded, restores it from minimized, then activates it;
    ''' exceptions from these steps are caught and ignored.
    ''' </summary>
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Not IsLoad Then
                Me.Show()
            End If
            If Me.WindowState = Windows.WindowState.Minimized Then
                ' Restoring to Maximized raises StateChanged, which switches FullScreen on when it
                ' is not already.
                If My.Settings.MainWindowFullScreen = True Then
                    Me.WindowState = WindowState.Maximized
                Else
                    Me.WindowState = WindowState.Normal
                End If
            End If
            Me.Activate()
        Catch ex As Exception

        End Try
    End Sub
    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            ' Acts only on a real change, so repeated sets of the same value leave the window
            ' alone.
            If _FullScreen <> value Then
                _FullScreen = value
                If value = True Then
                    ' Dropping to Normal first means the Maximized set below is a real state
                    ' change applied with the borderless style already in place.
                    If Me.WindowState = WindowState.Maximized Then Me.WindowState = WindowState.Normal
                    Me.WindowStyle = WindowStyle.None
                    Me.ResizeMode = ResizeMode.NoResize
                    Me.WindowState = WindowState.Maximized
                Else
                    Me.WindowStyle = WindowStyle.SingleBorderWindow
                    Me.ResizeMode = ResizeMode.CanResizeWithGrip
                    Me.WindowState = WindowState.Normal
                End If
            End If
        End Set
    End Property

    Private Sub StoryandRecordList_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        If WindowState = WindowState.Maximized Then
            ' The empty branch covers windows already in full screen or a setting that forbids it.
            ' Setting FullScreen here cycles WindowState through Normal and Maximized, re-entering
            ' this handler, but FullScreen is then True so it stops.
            If FullScreen = True OrElse My.Settings.MainWindowFullScreen = False Then
            Else
                FullScreen = True
            End If
        End If
    End Sub

    Private _LastMovingTime As DateTime
    Private ReadOnly Property IsMoving As Boolean
        Get
            ' True within 300 ms of the last ShowRecordOrStory set, matching the 0.3 s animations;
            ' Math.Abs makes the test independent of the subtraction order.
            Return Math.Abs((_LastMovingTime - Now).TotalMilliseconds) < 300
        End Get
    End Property
    Private _ShowRecordOrStory As Boolean
    Friend Property ShowRecordOrStory As Boolean
        Get
            Return Me._ShowRecordOrStory
        End Get
        Private Set(ByVal value As Boolean)
            ' closeanimation (target 0) is shared by width and opacity animations because both
            ' shrink to 0; each set restarts all four animations from their current values.
            Dim closeanimation As New Animation.DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3)))
            Dim openanimation As New Animation.DoubleAnimation(GoldenWidth, New Duration(TimeSpan.FromSeconds(0.3)))
            Dim showanimation As New Animation.DoubleAnimation(1, New Duration(TimeSpan.FromSeconds(0.3)))
            _ShowRecordOrStory = value
            If value = True Then
                Me.RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, closeanimation)
                Me.RecordMainGrid.BeginAnimation(FrameworkElement.OpacityProperty, closeanimation)
                Me.StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, openanimation)
                Me.StoryMainGrid.BeginAnimation(FrameworkElement.OpacityProperty, showanimation)
            Else
                Me.RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, openanimation)
                Me.RecordMainGrid.BeginAnimation(FrameworkElement.OpacityProperty, showanimation)
                Me.StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, closeanimation)
                Me.StoryMainGrid.BeginAnimation(FrameworkElement.OpacityProperty, closeanimation)
            End If
            ' Stamps the switch so IsMoving can suppress repeat hovers until the animation ends.
            _LastMovingTime = Now
        End Set
    End Property
    ''' <summary>
    ''' Set only in MainGrid_SizeChanged, e.g. a 1000 px MainGrid gives 618 px; it stays 0 before
    ''' the first size change.
    ''' </summary>
    Private GoldenWidth As Double
    Private Sub MainGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MainGrid.SizeChanged
        GoldenWidth = MainGrid.ActualWidth * 0.618
        ' Zero-duration animations are used because earlier animations hold the Width values; a
        ' plain assignment would be hidden by the held animated value.
        Dim closeanimation As New Animation.DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0)))
        Dim openanimation As New Animation.DoubleAnimation(GoldenWidth, New Duration(TimeSpan.FromSeconds(0)))
        If ShowRecordOrStory = True Then
            Me.RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, closeanimation)
            Me.StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, openanimation)
        Else
            Me.RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, openanimation)
            Me.StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, closeanimation)
        End If
    End Sub

    Private Sub StoryIndexListGrid_MouseEnter_1(sender As Object, e As MouseEventArgs)
        ' Skips only while an animation toward the story pane is still running; a hover during the
        ' opposite animation switches at once.
        If IsMoving = True AndAlso ShowRecordOrStory = True Then
        Else
            ShowRecordOrStory = True
        End If
    End Sub

    Private Sub RecordsIndexListGrid_MouseEnter_1(sender As Object, e As MouseEventArgs)
        ' Mirror of the story handler: skipped only while an animation toward the records pane is
        ' running.
        If IsMoving = True AndAlso ShowRecordOrStory = False Then
        Else
            ShowRecordOrStory = False
        End If
    End Sub

    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Me.FullScreen = My.Settings.MainWindowFullScreen()

        ' Starts the selector at the first "i" element of the records index; First throws if there
        ' is none.
        Me.RecordIndexSelector.DataContext = My.Application.Project.RecordsIndexXESources.Elements(Namespaces.RecordsIndex_Namespace.GetName("i")).First
        StoryGroupeListBox.DataContext = My.Application.Project.StoryIndexXESources
        ' Any exception from preselecting the first volume is ignored so construction continues.
        Try
            StoryGroupeListBox.SelectedIndex = 0
        Catch ex As Exception

        End Try
        My.Application.SetFont(Me)
    End Sub
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)
        ' Starting value: records pane expanded, story pane collapsed.
        Me.ShowRecordOrStory = False
    End Sub
    Private _ClosingAnimationEnabled As Boolean = False
    ''' <summary>
    ''' Two-pass close in full screen: the first pass fades MainGrid, cancels the close and starts
    ''' CloseingTimer; the timer closes again, and this second pass, with the flag set, stops the
    ''' timer and falls through to removal. Outside full screen removal happens at once.
    ''' </summary>
    Private Sub Window_Closing_1(sender As Object, e As ComponentModel.CancelEventArgs)
        If Me.FullScreen = True Then
            If Not _ClosingAnimationEnabled Then
                _ClosingAnimationEnabled = True
                Dim closeAnimation As New Animation.DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3)))
                MainGrid.BeginAnimation(FrameworkElement.OpacityProperty, closeAnimation)
                e.Cancel = True
                If IsNothing(CloseingTimer) Then
                    ' A System.Timers.Timer repeats by default, which is why the second pass stops
                    ' it.
                    CloseingTimer = New Timers.Timer
                    CloseingTimer.Interval = 300
                End If
                CloseingTimer.Start()
                Exit Sub
            Else
                CloseingTimer.Stop()
            End If
        End If
        My.Application.Project.RemoveWindowFromCollection(FileCode)

    End Sub
    Private WithEvents CloseingTimer As Timers.Timer
    Private Sub CloseingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles CloseingTimer.Elapsed
        ' Elapsed fires on a thread-pool thread, so Close is marshalled to the window's UI thread.
        Dispatcher.Invoke(Sub()
                              MyBase.Close()
                          End Sub)
    End Sub

    Private Sub MainGrid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        ' Right-clicks on a TextBox leave the menu as it is; anywhere else toggles it.
        If TypeOf e.Source Is TextBox Then
        Else
            MainMenuShow = Not MainMenuShow
        End If
    End Sub

    ''' <summary>
    ''' Animates MainMenu's height to 50 (shown) or 0 (hidden) over 0.3 s and records the new state.
    ''' </summary>
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(value As Boolean)
            If value = True Then
                Dim menuanimation As New Animation.DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.3)))
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, menuanimation)
            Else
                Dim menuanimation As New Animation.DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3)))
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, menuanimation)
            End If
            _MainMenuShow = value
        End Set
    End Property
    Private _MainMenuShow As Boolean

    Private Sub MainGrid_MouseLeftButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        ' Any left click in MainGrid hides an open menu.
        If MainMenuShow = True Then
            MainMenuShow = False
        End If
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        FullScreen = Not _FullScreen
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Me.Close(SaveState.NoSave)
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        ' Opens or reuses the edit window for this code and brings it to the front through TryAct.
        My.Application.Project.OpenEditWindow("LE").TryAct()
    End Sub

    Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LF").TryAct()
    End Sub

    Private Sub MainMenu_MouseEnter_1(sender As Object, e As MouseEventArgs)
        ' Hovering over the menu strip opens it; leaving it closes it again.
        If MainMenuShow = False Then
            MainMenuShow = True
        End If
    End Sub

    Private Sub MainMenu_MouseLeave_1(sender As Object, e As MouseEventArgs)
        If MainMenuShow = True Then
            MainMenuShow = False
        End If
    End Sub

    Private Sub Button_Click_10(sender As Object, e As RoutedEventArgs)
        Dim sl As XElement = My.Application.Project.StoryIndexXESources
        ' Export stops quietly when there is no story index or the save dialog returns an empty
        ' path.
        If IsNothing(sl) Then Exit Sub
        Dim path As String = DialoadFunction.GetRtfSavePath()
        If path = "" Then
            Exit Sub
        End If
        Dim r As New asynchronousRTFS(RTFType.StoryLine, sl)
        r.StartSave(path)
    End Sub

    Private Sub Grid_MouseLeftButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        ' The clicked grid's DataContext is an index element; its i attribute picks the record,
        ' e.g. i="12" opens "FR12".
        Dim re As XElement = CType(CType(sender, Grid).DataContext, XElement)
        Dim record As Integer = CInt(re.@i)
        My.Application.Project.OpenEditWindow("FR" & record).TryAct()
    End Sub

    Private Sub Grid_MouseLeftButtonUp_2(sender As Object, e As MouseButtonEventArgs)
        Dim re As XElement = CType(CType(sender, Grid).DataContext, XElement)
        ' Same pattern for stories: i="7" opens "FS7".
        Dim story As Integer = CInt(re.@i)
        My.Application.Project.OpenEditWindow("FS" & story).TryAct()
    End Sub

    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        Dim cParentItem As XElement = Me.RecordIndexSelector.SelectedItem
        Dim cLevel As Byte
        Try
            ' A parent whose level cannot be read aborts the command before any prompt appears.
            cLevel = My.Application.Project.GetRecordIndexLevel(cParentItem)
        Catch ex As Exception
            Exit Sub
        End Try
        ' At level 5 or deeper, the new folder goes to the current parent instead, which caps the
        ' depth. The selector only moves into cParentItem while below that cap.
        If cLevel >= 5 Then cParentItem = Me.RecordIndexSelector.CurrentParentItem
        Dim cNewTitle As String = DialoadFunction.InputBox("请输入新目录的标题：", "", 25)
        ' An empty title cancels.
        If cNewTitle = "" Then Exit Sub
        My.Application.Project.AddNewRecordIndexGroupe(cNewTitle, cParentItem)
        If cLevel < 5 Then
            ' Below the cap the selector moves into the parent so the new folder is listed;
            ' ReloadData refreshes the view either way.
            Me.RecordIndexSelector.DataContext = cParentItem
        End If
        Me.RecordIndexSelector.ReloadData()
    End Sub

    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        Dim tite As String = DialoadFunction.InputBox("请输入新卷的标题：", "", 25)
        If tite = "" Then Exit Sub
        My.Application.Project.AddNewStoryIndexGroupe(tite)
        ' Moves the selection to the last volume in the list.
        StoryGroupeListBox.SelectedIndex = StoryGroupeListBox.Items.Count - 1
    End Sub

    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        Dim tite As String = DialoadFunction.InputBox("请输入新档案的标题：", "", 25)
        If tite = "" Then Exit Sub
        ' Creates the record under the folder currently selected in RecordIndexSelector.
        My.Application.Project.CreatNewRecord(tite, Me.RecordIndexSelector.SelectedItem, -1, "")
        ' Re-reads the bound item source so the list shows the new record.
        RecordItemListBox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End Sub

    Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
        ' Nothing happens without a selected volume; its i attribute is passed as text to
        ' CreatNewStory.
        Dim cVolume As XElement = Me.StoryGroupeListBox.SelectedItem
        If Not IsNothing(cVolume) Then
            Dim tite As String = DialoadFunction.InputBox("请输入新故事的标题：", "", 25)
            If tite = "" Then Exit Sub
            My.Application.Project.CreatNewStory(tite, cVolume.@i.ToString(), -1, "")
            StoryItemListBox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
        End If

    End Sub
End Class
