' Edits two indexes held by My.Application.Project directly as XElements. The records index is a
' tree of folder elements named i that hold record entries, and the story index is a set of volume
' elements named g that hold stories. The window plugs into the project through FileEdiWindow
' under the code LE, so the project can activate, save and close it. Two list panels trade width
' when the mouse enters them, and a right-click toggles an animated menu. Moves take two steps. A
' start handler fills the shared move fields and shows dark boards with confirm and cancel
' buttons. hidenDarkBord clears every field, and IsDoingMoveItem stops a second move from starting
' while one is pending.
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Xml.Linq
Public Class RecordAndStoryEditWindow
    Inherits Window
    Implements FileEdiWindow
    ''' <summary>
    ''' SaveState is ignored; the only unsaved state is a pending folder move, which closing
    ''' cancels, so closing always reports success.
    ''' </summary>
    Public Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        ' MyBase.Close raises Closing, and in full screen that handler cancels the first attempt
        ' and finishes the close 300 ms later from a timer. True is returned even while the window
        ' is still fading out.
        MyBase.Close
        Return True
    End Function
    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            ' This is the key the project uses to register this window, and Window_Closing_1
            ' removes the entry under the same key.
            Return "LE"
        End Get
    End Property

    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return "索引 - 档案与故事 - 编辑模式"
        End Get
    End Property

    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            ' A folder being moved is detached from the records index until the move ends.
            Return IsNothing(RecordInMoveElement)
        End Get
    End Property

    Public ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            ' IsLoaded stays False until the window has been shown, so TryAct uses this to decide
            ' whether Show is still needed.
            Return Me.IsLoaded
        End Get
    End Property

    Public Sub Save() Implements FileEdiWindow.Save
        ' A project save cancels a pending folder move, so the index is written with the folder in
        ' its old place.
        RecordIndexMoveCancel_Sub()
    End Sub

    ''' <summary>
    ''' Shows the window if needed and restores it from minimized, to maximized or normal according
    ''' to the full-screen setting, then activates it. Callers chain this directly onto
    ''' OpenEditWindow, so any exception is swallowed rather than passed back to them.
    ''' </summary>
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Not IsLoad Then
                Me.Show()
            End If
            If Me.WindowState = Windows.WindowState.Minimized Then
                ' Restoring to maximized raises StateChanged, which turns full screen on when the
                ' same setting is set.
                If My.Settings.MainWindowFullScreen Then
                    Me.WindowState = Windows.WindowState.Maximized
                Else
                    Me.WindowState = Windows.WindowState.Normal
                End If
            End If
            Me.Activate()
        Catch ex As Exception
            'DoNothing
        End Try
    End Sub
    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            ' Assigning the current value does nothing. In New, the first assignment applies the
            ' setting and the second finds the value already equal.
            If Not _FullScreen = value Then
                _FullScreen = value
                If value Then
                    ' The maximized state is dropped first, so that maximizing again after the
                    ' border is removed covers the whole screen instead of keeping the bordered
                    ' bounds.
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
            End If
        End Set
    End Property
    Private _FullScreen As Boolean

    ''' <summary>
    ''' Promotes a plain maximize, such as one from the title bar, to borderless full screen when
    ''' the setting asks for it. The setter sets Maximized again, which re-raises this event, but
    ''' _FullScreen is already True by then, so it does not recurse.
    ''' </summary>
    Private Sub RecordAndStoryEditWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        If Me.WindowState = Windows.WindowState.Maximized Then
            If Not FullScreen AndAlso My.Settings.MainWindowFullScreen Then
                FullScreen = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' True within 300 ms of the last panel switch, which matches the 0.3 s animation. Math.Abs
    ''' makes a timestamp slightly in the future count too.
    ''' </summary>
    Private ReadOnly Property IsMoving As Boolean
        Get
            Return (Math.Abs((_LastMovingTime - Now()).TotalMilliseconds) < 300)
        End Get
    End Property
    Private _LastMovingTime As DateTime

    ''' <summary>
    ''' True shows the story side and False shows the records side. The setter widens the chosen
    ''' list grid to GoldenWidth and fades its main grid to opacity 1. The other list shrinks to
    ''' width 0 and its main grid fades to 0, all over 0.3 s. The close animation targets 0, so the
    ''' same object serves for both width and opacity.
    ''' </summary>
    Friend Property ShowRecordOrStory As Boolean
        Get
            Return _ShowRecordOrStory
        End Get
        Private Set(value As Boolean)
            Const cClosedWidth As Double = 0
            Dim cDura As New Duration(System.TimeSpan.FromSeconds(0.3))
            Dim cCloseAnimation As New DoubleAnimation(cClosedWidth, cDura)
            Dim cOpenAnimation As New DoubleAnimation(GoldenWidth, cDura)
            Dim cShowAnimation As New DoubleAnimation(1, cDura)
            _ShowRecordOrStory = value
            If value Then
                RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, cCloseAnimation)
                RecordMainGrid.BeginAnimation(UIElement.OpacityProperty, cCloseAnimation)
                StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, cOpenAnimation)
                StoryMainGrid.BeginAnimation(UIElement.OpacityProperty, cShowAnimation)
            Else
                RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, cOpenAnimation)
                RecordMainGrid.BeginAnimation(UIElement.OpacityProperty, cShowAnimation)
                StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, cCloseAnimation)
                StoryMainGrid.BeginAnimation(UIElement.OpacityProperty, cCloseAnimation)
            End If
            ' The switch time is stamped here, and IsMoving reads it to ignore repeated mouse
            ' entries while the animation runs.
            _LastMovingTime = Now
        End Set
    End Property
    Private _ShowRecordOrStory As Boolean

    ''' <summary>
    ''' Set only by MainGrid_SizeChanged, as 0.618 of the grid's actual width.
    ''' </summary>
    Private GoldenWidth As Double

    ''' <summary>
    ''' Re-applies the current layout with zero-duration animations, so the panels snap to the new
    ''' proportion. An animation holds its final value over local values, so the widths must be
    ''' replaced by new animations rather than assigned. For example, a 1000 px grid gives the open
    ''' list 618 px and the closed list 0. Opacity is left as it is.
    ''' </summary>
    Private Sub MainGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MainGrid.SizeChanged
        GoldenWidth = MainGrid.ActualWidth * 0.618
        Const cClosedWidth As Double = 0
        Dim cDura As New Duration(Timespan.FromSeconds(0))
        Dim cCloseAnimation As New DoubleAnimation(cClosedWidth, cDura)
        Dim cOpenAnimation As New DoubleAnimation(GoldenWidth, cDura)
        If ShowRecordOrStory Then
            RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, cCloseAnimation)
            StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, cOpenAnimation)
        Else
            RecordsListGrid.BeginAnimation(FrameworkElement.WidthProperty, cOpenAnimation)
            StoryListGrid.BeginAnimation(FrameworkElement.WidthProperty, cCloseAnimation)
        End If

    End Sub

    ''' <summary>
    ''' Switches to stories, except when stories are already showing and the last switch was under
    ''' 300 ms ago, so re-entering the grid during its own widening does not restart the animation.
    ''' </summary>
    Private Sub StoryIndexListGrid_MouseEnter_1(sender As Object, e As Input.MouseEventArgs)
        If Not (IsMoving AndAlso ShowRecordOrStory) Then ShowRecordOrStory = True
    End Sub

    ''' <summary>
    ''' Mirror of the story handler: it switches to records unless records were just switched in.
    ''' </summary>
    Private Sub RecordsIndexListGrid_MouseEnter_1(sender As Object, e As Input.MouseEventArgs)
        If Not (IsMoving AndAlso Not ShowRecordOrStory) Then ShowRecordOrStory = False
    End Sub

    ''' <summary>
    ''' The records index must contain at least one i element, because First throws on an empty
    ''' sequence. The selector starts at that first folder.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        FullScreen = My.Settings.MainWindowFullScreen
        FullScreen = My.Settings.MainWindowFullScreen
        RecordIndexSelector.DataContext = My.Application.Project.RecordsIndexXESources.Elements(Namespaces.RecordsIndex_Namespace.GetName("i")).First
        StoryGroupeListBox.DataContext = My.Application.Project.StoryIndexXESources
        ' Any exception from selecting the first volume is ignored, so construction continues.
        Try
            StoryGroupeListBox.SelectedIndex = 0
        Catch ex As Exception

        End Try
        Title = FileHeaderText
        My.Application.SetFont(Me)
    End Sub
    Private XESources As XElement

    ''' <summary>
    ''' Opening on the records side also stamps the switch time, so IsMoving is meaningful from the
    ''' start.
    ''' </summary>
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)
        ShowRecordOrStory = False
    End Sub
    Private _ClosingAnimationEnabled As Boolean = False
    ''' <summary>
    ''' In full screen, the first Closing call cancels itself, fades MainGrid to 0 over 0.3 s and
    ''' starts a 300 ms timer. The timer closes again, and on that second pass the flag is already
    ''' set, so the timer is stopped and the close goes through. Outside full screen, the close goes
    ''' through at once.
    ''' </summary>
    Private Sub Window_Closing_1(sender As Object, e As ComponentModel.CancelEventArgs)
        If Me.FullScreen Then
            If Not _ClosingAnimationEnabled Then
                _ClosingAnimationEnabled = True
                Const cOpacity As Double = 0
                Dim cDura As New Duration(System.TimeSpan.FromSeconds(0.3))
                Dim cMainGridOpacity As New DoubleAnimation(cOpacity, cDura)
                MainGrid.BeginAnimation(UIElement.OpacityProperty, cMainGridOpacity)
                e.Cancel = True
                ' The timer is created once and reused. Its default AutoReset would keep it
                ' firing, which is why the second pass stops it.
                If IsNothing(CloseingTimer) Then
                    CloseingTimer = New Timer
                    CloseingTimer.Interval = 300
                End If
                CloseingTimer.Start()
                Exit Sub
            Else
                CloseingTimer.Stop()
            End If
        End If
        ' Reached only on the pass that really closes, so the project drops this window's entry
        ' exactly once. A folder move still pending is cancelled, so the folder goes back to its
        ' parent.
        RecordIndexMoveCancel_Sub()
        My.Application.Project.RemoveWindowFromCollection(FileCode)
    End Sub
    Private WithEvents CloseingTimer As Timer

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a pool thread, so the close is marshalled to the
    ''' window's dispatcher.
    ''' </summary>
    Private Sub CloseingTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles CloseingTimer.Elapsed
        Me.Dispatcher.Invoke(New Action(Sub() MyBase.Close()))
    End Sub

    ''' <summary>
    ''' A right-click on a TextBox is left alone so the text box keeps its own right-click
    ''' behaviour. A right-click anywhere else toggles the menu.
    ''' </summary>
    Private Sub MainGrid_MouseRightButtonUp_1(sender As Object, e As Input.MouseButtonEventArgs)
        If TypeOf e.Source Is TextBox Then 'DoNothing

        Else
            MainMenuShow = Not MainMenuShow
        End If
    End Sub

    ''' <summary>
    ''' The setter animates MainMenu height to 50 or 0 over 0.3 s. It does this even when the value
    ''' is unchanged, so callers check the current value first.
    ''' </summary>
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(value As Boolean)
            If value Then
                Dim cHeight As New DoubleAnimation(50, New Duration(Timespan.FromSeconds(0.3)))
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, cHeight)
            Else
                Dim cHeight As New DoubleAnimation(0, New Duration(Timespan.FromSeconds(0.3)))
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, cHeight)
            End If
            _MainMenuShow = value
        End Set
    End Property
    Private _MainMenuShow As Boolean

    ''' <summary>
    ''' Checked records or stories waiting for confirmation, set by Button_Click_6 or Button_Click_7
    ''' and cleared by hidenDarkBord.
    ''' </summary>
    Private MoveItems As List(Of XElement)
    ''' <summary>
    ''' The folder or volume the pending items came from. Its namespace tells the two confirm
    ''' handlers whether the move belongs to them.
    ''' </summary>
    Private MoveItemsParent As XElement
    ''' <summary>
    ''' The folder detached by Button_Click_11. While this is set, it is in no tree, and HasSaved
    ''' reports False.
    ''' </summary>
    Private RecordInMoveElement As XElement
    ''' <summary>
    ''' The detached folder's former parent, used by RecordIndexMoveCancel_Sub to put it back.
    ''' </summary>
    Private RecordIndexMoveParent As XElement

    Private Sub MainGrid_MouseLeftButtonUp_1(sender As Object, e As Input.MouseButtonEventArgs)
        If MainMenuShow Then MainMenuShow = False
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' Toggles between borderless full screen and a normal bordered window.
        Me.FullScreen = Not Me.FullScreen
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' Closes through the FileEdiWindow path, which ignores the save state.
        Me.Close(SaveState.NoSave)
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        ' Asks the project for the window registered under LL and brings it forward.
        ' Button_Click_5 does the same for LF.
        My.Application.Project.OpenEditWindow("LL").TryAct
    End Sub

    Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
        My.Application.Project.OpenEditWindow("LF").TryAct
    End Sub

    ''' <summary>
    ''' The menu also opens on hover and closes when the mouse leaves it.
    ''' </summary>
    Private Sub MainMenu_MouseEnter_1(sender As Object, e As Input.MouseEventArgs)
        If MainMenuShow = False Then MainMenuShow = True
    End Sub

    Private Sub MainMenu_MouseLeave_1(sender As Object, e As Input.MouseEventArgs)
        If MainMenuShow Then MainMenuShow = False
    End Sub

    ''' <summary>
    ''' Exports the story index as an RTF document in the background. Nothing happens if there is no
    ''' story index or if the path comes back empty.
    ''' </summary>
    Private Sub Button_Click_23(sender As Object, e As RoutedEventArgs)
        Dim cXE As XElement = My.Application.Project.StoryIndexXESources
        If IsNothing(cXE) Then Exit Sub
        Dim cPath As String = GetRtfSavePath()
        If cPath = "" Then Exit Sub
        Dim cSave As New asynchronousRTFS(RTFType.StoryLine, cXE)
        cSave.StartSave(cPath)
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree. Each child is tested before its own subtree is
    ''' searched, and the first match wins. Nothing is returned when no descendant has the requested
    ''' type.
    ''' </summary>
    Private Function FindVisualChild(Of childItem As DependencyObject)(ByVal obj As DependencyObject) As childItem
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1 Step 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If Not child Is Nothing AndAlso TypeOf child Is childItem Then
                Return CType(child, childItem)
            Else
                Dim found As childItem = FindVisualChild(Of childItem)(child)
                If Not found Is Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Acts only when the pending move came from a story volume and the selected target is a volume
    ''' element. Each story is detached and appended to the end of the target volume in selection
    ''' order. Choosing the source volume shows a message and moves nothing. Move mode ends in every
    ''' case.
    ''' </summary>
    Private Sub StoryMoveConfirm_Click_1(sender As Object, e As RoutedEventArgs)
        If Not (IsNothing(MoveItems) OrElse IsNothing(MoveItemsParent)) Then
            If MoveItemsParent.Name.Namespace Is Namespaces.StoryIndex_Namespace Then
                Dim cAfterItem = StoryGroupeListBox.SelectedItem
                ' XName and XNamespace instances are atomized, so Is compares them correctly.
                If Not IsNothing(cAfterItem) AndAlso TypeOf cAfterItem Is XElement AndAlso DirectCast(cAfterItem, XElement).Name Is Namespaces.StoryIndex_Namespace.GetName("g") Then
                    Dim cAfterElement As XElement = DirectCast(cAfterItem, XElement)
                    If MoveItemsParent.Equals(cAfterElement) Then
                        MsgBox("不能够移动到同一个卷下哦！", False, False)
                    Else
                        For Each tMover As XElement In MoveItems
                            tMover.Remove()
                            cAfterElement.Add(tMover)
                        Next
                    End If
                End If

            End If

        End If
        hidenDarkBord()
    End Sub

    ''' <summary>
    ''' Record counterpart of the story confirm. It targets the folder selected in
    ''' RecordIndexSelector, and a target equal to the source is refused. After moving, it forces
    ''' the record list to re-read its items source, so the moved records leave the displayed list.
    ''' </summary>
    Private Sub RecordMoveConfirm_Click_1(sender As Object, e As RoutedEventArgs)
        If Not (IsNothing(MoveItems) OrElse IsNothing(MoveItemsParent)) Then
            If MoveItemsParent.Name.Namespace Is Namespaces.RecordsIndex_Namespace Then
                Dim cAfterElement As XElement = RecordIndexSelector.SelectedItem
                If Not IsNothing(cAfterElement) AndAlso TypeOf cAfterElement Is XElement AndAlso cAfterElement.Name Is Namespaces.RecordsIndex_Namespace.GetName("i") Then
                    If MoveItemsParent.Equals(cAfterElement) Then
                        MsgBox("不能够移动到同一个索引目录下哦！", False, False)
                    Else
                        For Each tMover As XElement In MoveItems
                            tMover.Remove()
                            cAfterElement.Add(tMover)
                        Next
                        Me.RecordItemListBox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
                    End If
                End If

            End If

        End If
        hidenDarkBord()
    End Sub
    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        ' A folder move still pending would be dropped by this move's confirm or cancel.
        If IsDoingMoveItem Then Exit Sub
        ' Collects the checked items. Each item's container is found, then its first
        ' ContentPresenter, then the ToggleButton named SelectedButton in its data template.
        ' IsChecked is nullable, and comparing it to True excludes both unchecked and Nothing. The
        ' same loop appears in the other bulk handlers.
        Dim cList As New List(Of XElement)
        For Each item In RecordItemListBox.Items
            Dim cListBoxItem As ListBoxItem = RecordItemListBox.ItemContainerGenerator.ContainerFromItem(item)
            Dim ContentPresenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(cListBoxItem)
            Dim DataTemplate As DataTemplate = ContentPresenter.ContentTemplate
            Dim Button As Primitives.ToggleButton = DataTemplate.FindName("SelectedButton", ContentPresenter)
            If Button.IsChecked = True Then
                cList.Add(item)
            End If
        Next
        ' With nothing checked, the handler does nothing. Otherwise the right board grows to 0.809
        ' of the grid width over 0.2 s, for example 809 px of a 1000 px grid, and only the record
        ' confirm and cancel buttons are shown. The folder selected now becomes the source.
        If cList.Count > 0 Then
            Const cShadeRatio As Double = 0.809
            Dim cDura As New Duration(Timespan.FromSeconds(0.2))
            Dim cRightShade As New DoubleAnimation(MainGrid.ActualWidth * cShadeRatio, cDura)
            RightDarkBoard.BeginAnimation(FrameworkElement.WidthProperty, cRightShade)
            RecordMoveCancel.Visibility = Windows.Visibility.Visible
            RecordMoveConfirm.Visibility = Windows.Visibility.Visible
            StoryMoveCancel.Visibility = Windows.Visibility.Hidden
            StoryMoveConfirm.Visibility = Windows.Visibility.Hidden
            RecordIndexMoveCancel.Visibility = Windows.Visibility.Hidden
            RecordIndexMoveConfirm.Visibility = Windows.Visibility.Hidden
            MoveItems = cList
            MoveItemsParent = RecordIndexSelector.SelectedItem
        End If
    End Sub
    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        If IsDoingMoveItem Then Exit Sub
        Dim cList As New List(Of XElement)
        For Each item In StoryItemListBox.Items
            Dim cListBoxItem As ListBoxItem = StoryItemListBox.ItemContainerGenerator.ContainerFromItem(item)
            Dim ContentPresenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(cListBoxItem)
            Dim DataTemplate As DataTemplate = ContentPresenter.ContentTemplate
            Dim Button As Primitives.ToggleButton = DataTemplate.FindName("SelectedButton", ContentPresenter)
            If Button.IsChecked = True Then
                cList.Add(item)
            End If
        Next
        ' The story move shades both sides: the right board grows to 0.618 and the left to 0.191
        ' of the grid width, for example 618 px and 191 px of 1000 px. The source is the currently
        ' selected volume.
        If cList.Count > 0 Then
            Const cRightShadeRatio As Double = 0.618
            Const cLeftShadeRatio As Double = 0.191
            Dim cDura As New Duration(Timespan.FromSeconds(0.2))
            Dim cRightShade As New DoubleAnimation(MainGrid.ActualWidth * cRightShadeRatio, cDura)
            Dim cLeftShade As New DoubleAnimation(MainGrid.ActualWidth * cLeftShadeRatio, cDura)
            RightDarkBoard.BeginAnimation(FrameworkElement.WidthProperty, cRightShade)
            LeftDarkBoard.BeginAnimation(FrameworkElement.WidthProperty, cLeftShade)
            RecordMoveCancel.Visibility = Windows.Visibility.Hidden
            RecordMoveConfirm.Visibility = Windows.Visibility.Hidden
            StoryMoveCancel.Visibility = Windows.Visibility.Visible
            StoryMoveConfirm.Visibility = Windows.Visibility.Visible
            RecordIndexMoveCancel.Visibility = Windows.Visibility.Hidden
            RecordIndexMoveConfirm.Visibility = Windows.Visibility.Hidden
            MoveItems = cList
            MoveItemsParent = StoryGroupeListBox.SelectedItem
        End If
    End Sub

    Private Sub StoryMoveCancel_Click_1(sender As Object, e As RoutedEventArgs)
        hidenDarkBord()
    End Sub

    Private Sub RecordMoveCancel_Click_1(sender As Object, e As RoutedEventArgs)
        hidenDarkBord()
    End Sub

    ''' <summary>
    ''' Ends every kind of move. It collapses both boards, hides all six buttons and clears all four
    ''' move fields, so IsDoingMoveItem turns False. It does not reattach a detached folder, so a
    ''' folder cancel must restore the folder before calling this.
    ''' </summary>
    Private Sub hidenDarkBord()
        Dim cDura As New Duration(Timespan.FromSeconds(0.2))
        Dim cRightWidth As New DoubleAnimation(0, cDura)
        Dim cLeftWidth As New DoubleAnimation(0, cDura)
        RightDarkBoard.BeginAnimation(FrameworkElement.WidthProperty, cRightWidth)
        LeftDarkBoard.BeginAnimation(FrameworkElement.WidthProperty, cLeftWidth)
        RecordMoveCancel.Visibility = Windows.Visibility.Hidden
        RecordMoveConfirm.Visibility = Windows.Visibility.Hidden
        StoryMoveCancel.Visibility = Windows.Visibility.Hidden
        StoryMoveConfirm.Visibility = Windows.Visibility.Hidden
        RecordIndexMoveCancel.Visibility = Windows.Visibility.Hidden
        RecordIndexMoveConfirm.Visibility = Windows.Visibility.Hidden
        MoveItems = Nothing
        MoveItemsParent = Nothing
        RecordInMoveElement = Nothing
        RecordIndexMoveParent = Nothing
    End Sub

    ''' <summary>
    ''' Starts a folder move. The selection must be an i element that is not a root: a root has no
    ''' parent, an i attribute of 0, or a parent named RecordsIndex.
    ''' </summary>
    Private Sub Button_Click_11(sender As Object, e As RoutedEventArgs)
        If IsDoingMoveItem Then Exit Sub
        Dim cCurrentItem As XElement = RecordIndexSelector.SelectedItem
        If IsNothing(cCurrentItem) Then Exit Sub
        If cCurrentItem.Name <> Namespaces.RecordsIndex_Namespace.GetName("i") Then Exit Sub
        Dim cParent As XElement = cCurrentItem.Parent
        If IsNothing(cParent) OrElse CInt(cCurrentItem.@i) = 0 OrElse cParent.Name.LocalName = "RecordsIndex" Then
            MsgBox("根目录无法：1、移动，2、删除。如果您看它不爽，只能够对它重命名！", False, False)
            Exit Sub
        End If
        Const cShadeRatio As Double = 0.809
        Dim cDura As New Duration(Timespan.FromSeconds(0.2))
        Dim cRightShade As New DoubleAnimation(MainGrid.ActualWidth * cShadeRatio, cDura)
        RightDarkBoard.BeginAnimation(FrameworkElement.WidthProperty, cRightShade)
        RecordMoveCancel.Visibility = Windows.Visibility.Hidden
        RecordMoveConfirm.Visibility = Windows.Visibility.Hidden
        StoryMoveCancel.Visibility = Windows.Visibility.Hidden
        StoryMoveConfirm.Visibility = Windows.Visibility.Hidden
        RecordIndexMoveCancel.Visibility = Windows.Visibility.Visible
        RecordIndexMoveConfirm.Visibility = Windows.Visibility.Visible

        RecordInMoveElement = cCurrentItem
        RecordIndexMoveParent = cParent
        ' The folder is removed from the tree at once, and the selector shows its former parent so
        ' the user can browse to a target.
        cCurrentItem.Remove()
        RecordIndexSelector.DataContext = cParent
        RecordIndexSelector.ReloadData()
    End Sub
    Private Sub RecordIndexMoveCancel_Click_1(sender As Object, e As RoutedEventArgs)
        RecordIndexMoveCancel_Sub()
    End Sub
    ''' <summary>
    ''' Puts the folder back only if it is still detached, appending it as the last child of its old
    ''' parent. Any failure while re-adding is ignored. hidenDarkBord runs even with no folder move
    ''' pending, so Save and closing also discard a pending record or story move.
    ''' </summary>
    Private Sub RecordIndexMoveCancel_Sub()
        If Not (IsNothing(RecordIndexMoveParent) OrElse IsNothing(RecordInMoveElement)) Then
            Try
                If IsNothing(RecordInMoveElement.Parent) Then
                    RecordIndexMoveParent.Add(RecordInMoveElement)
                End If
            Catch ex As Exception

            End Try

            RecordIndexSelector.ReloadData()
        End If
        hidenDarkBord()
    End Sub
    ''' <summary>
    ''' Any invalid state or target falls back to cancel, so the folder never stays detached after
    ''' this handler. If the target is at level 5 or deeper and the user agrees, the target's parent
    ''' is used instead. Picking the old parent also cancels. On success, the folder is appended to
    ''' the target and the selector shows the target.
    ''' </summary>
    Private Sub RecordIndexMoveConfirm_Click_1(sender As Object, e As RoutedEventArgs)
        If Not (IsNothing(RecordIndexMoveParent) OrElse IsNothing(RecordInMoveElement)) Then
            Dim cCurrentItem As XElement = RecordIndexSelector.SelectedItem
            If IsNothing(cCurrentItem) Then
                RecordIndexMoveCancel_Sub()
                Exit Sub
            End If
            If cCurrentItem.Name <> Namespaces.RecordsIndex_Namespace.GetName("i") Then
                RecordIndexMoveCancel_Sub()
                Exit Sub
            End If
            Dim cChangeParent As Boolean = False
            If My.Application.Project.GetRecordIndexLevel(cCurrentItem) >= 5 Then
                If MsgBox("允许最大的目录深度为5，所选第5层目录无法作为父目录，是否移动到当前目录中！", True, True) Then
                    cCurrentItem = cCurrentItem.Parent
                    cChangeParent = True
                Else
                    RecordIndexMoveCancel_Sub()
                    Exit Sub
                End If
            End If
            If RecordIndexMoveParent.Equals(cCurrentItem) Then
                MsgBox("无法移动到同一个目录下！", False, False)
                RecordIndexMoveCancel_Sub()
                Exit Sub
            End If
            cCurrentItem.Add(RecordInMoveElement)
            RecordIndexSelector.DataContext = cCurrentItem
            RecordIndexSelector.ReloadData()
            hidenDarkBord()
        Else
            RecordIndexMoveCancel_Sub()
        End If
    End Sub
    ''' <summary>
    ''' True while any of the four move fields is set. The non-short-circuit And evaluates all four
    ''' checks, which only read fields.
    ''' </summary>
    Private ReadOnly Property IsDoingMoveItem As Boolean
        Get
            Return Not (IsNothing(RecordInMoveElement) And
                IsNothing(RecordIndexMoveParent) And
                IsNothing(MoveItemsParent) And
                IsNothing(MoveItems))
        End Get
    End Property

    ''' <summary>
    ''' Adds a folder under the selected one. If the level lookup throws, for example with nothing
    ''' selected, the handler stops. At level 5 or deeper, the new folder goes under the selector's
    ''' CurrentParentItem and the view stays put. Below level 5, it goes under the selection and the
    ''' selector moves into it. An empty title cancels.
    ''' </summary>
    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        Dim cCurrentItem As XElement = RecordIndexSelector.SelectedItem
        Dim cLevel As Byte
        Try
            cLevel = My.Application.Project.GetRecordIndexLevel(cCurrentItem)
        Catch ex As Exception
            Exit Sub
        End Try
        If cLevel >= 5 Then cCurrentItem = RecordIndexSelector.CurrentParentItem
        Dim cNewItem As String = InputBox("请输入新目录的标题：", "", 25)
        If cNewItem = "" Then Exit Sub
        My.Application.Project.AddNewRecordIndexGroupe(cNewItem, cCurrentItem)
        If cLevel < 5 Then
            RecordIndexSelector.DataContext = cCurrentItem
        End If
        RecordIndexSelector.ReloadData()
    End Sub

    Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
        If IsDoingMoveItem Then Exit Sub
        Dim cCurrentItem As XElement = RecordIndexSelector.SelectedItem
        If IsNothing(cCurrentItem) Then Exit Sub
        ' Renames a folder by rewriting its n attribute. The name appears in the prompt, and an
        ' empty answer leaves the name unchanged.
        Dim cNewTitle As String = InputBox("将目录【" & cCurrentItem.@n.ToString & "】重命名为：", "", 25)
        If cNewTitle = "" Then Exit Sub
        cCurrentItem.@n = cNewTitle
    End Sub

    Private Sub Button_Click_10(sender As Object, e As RoutedEventArgs)
        If IsDoingMoveItem Then Exit Sub
        Dim cCurrentItem As XElement = RecordIndexSelector.SelectedItem
        ' Removing the folder drops its whole subtree, including records, after confirmation. The
        ' selector then shows the parent.
        If Not IsNothing(cCurrentItem) Then
            Dim cId As Integer = cCurrentItem.@i
            Dim cParentItem As XElement = cCurrentItem.Parent
            ' Same root rule as for moving: i = 0 or a direct child of RecordsIndex cannot be
            ' deleted.
            If cId = 0 OrElse cParentItem.Name.LocalName = "RecordsIndex" Then
                MsgBox("无法删除根目录！", False, False)
                Exit Sub
            End If
            If MsgBox("确认要删除【" & cCurrentItem.@n.ToString & "】下所有的子目录与档案索引吗？一旦删除无法找回！开发者建议您只将档案废弃而不是删除哦。", True, False) Then
                cCurrentItem.Remove()
                RecordIndexSelector.DataContext = cParentItem
                RecordIndexSelector.ReloadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a record in the folder that is selected in the index. The list binding is refreshed
    ''' afterwards so the new record appears.
    ''' </summary>
    Private Sub Button_Click_12(sender As Object, e As RoutedEventArgs)
        Dim cNewItem As String = InputBox("请输入新档案的标题：", "", 25)
        If cNewItem = "" Then Exit Sub
        My.Application.Project.CreatNewRecord(cNewItem, RecordIndexSelector.SelectedItem, -1, "")
        Me.RecordItemListBox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End Sub

    Private Sub Button_Click_13(sender As Object, e As RoutedEventArgs)
        Dim cList As New List(Of XElement)
        For Each item In RecordItemListBox.Items
            Dim cListBoxItem As ListBoxItem = RecordItemListBox.ItemContainerGenerator.ContainerFromItem(item)
            Dim ContentPresenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(cListBoxItem)
            Dim DataTemplate As DataTemplate = ContentPresenter.ContentTemplate
            Dim Button As Primitives.ToggleButton = DataTemplate.FindName("SelectedButton", ContentPresenter)
            If Button.IsChecked = True Then
                cList.Add(item)
            End If
        Next
        Dim cCount As Integer = cList.Count
        ' Deletion needs at least one checked record and a confirmation. The refresh afterwards
        ' makes the removed records disappear from the list.
        If cList.Count > 0 AndAlso (MsgBox("你确定要删除这" & cCount & "个档案吗？已经删除无法恢复哦！开发者建议您只是废弃档案！", True, False)) Then
            For Each item In cList
                item.Remove()
            Next
            Me.RecordItemListBox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
        End If
    End Sub

    Private Sub Button_Click_14(sender As Object, e As RoutedEventArgs)
        Dim cNewItem As String = InputBox("请输入新卷的标题：", "", 25)
        If cNewItem = "" Then Exit Sub
        My.Application.Project.AddNewStoryIndexGroupe(cNewItem)
        ' Selects the last entry of the volume list after the project adds the new volume.
        StoryGroupeListBox.SelectedIndex = StoryGroupeListBox.Items.Count - 1
    End Sub

    Private Sub Button_Click_15(sender As Object, e As RoutedEventArgs)
        If IsDoingMoveItem Then Exit Sub
        Dim cItem As XElement = StoryGroupeListBox.SelectedItem
        If IsNothing(cItem) Then Exit Sub
        Dim cNewTitle As String = InputBox("将卷【" & cItem.@n.ToString & "】重命名为：", "", 25)
        If cNewTitle = "" Then Exit Sub
        cItem.@n = cNewTitle
    End Sub

    Private Sub Button_Click_16(sender As Object, e As RoutedEventArgs)
        If IsDoingMoveItem Then Exit Sub
        Dim cItem As XElement = StoryGroupeListBox.SelectedItem
        If IsNothing(cItem) Then Exit Sub
        ' Only an empty volume can be deleted, and the parent must keep at least one volume.
        If cItem.HasElements Then
            MsgBox("无法删除包含故事的卷，请手动清空卷之后再删除卷！", False, False)
            Exit Sub
        End If
        Dim cParentItem As XElement = cItem.Parent
        If cParentItem.Elements.Count > 1 Then
            If MsgBox("您确实要删除这一个卷吗？", True, False) Then
                ' The first volume is taken after the removal, so deleting the first volume
                ' selects the next one.
                cItem.Remove()
                StoryGroupeListBox.SelectedItem = cParentItem.Elements.First
            End If
        Else
            MsgBox("您必须至少保留一个卷！", False, False)
        End If
    End Sub

    ''' <summary>
    ''' The list index must match the volume's position among its XML siblings. Removing the item
    ''' shifts the siblings left, so inserting before ElementAt(cIndex - 1) places it one step
    ''' earlier. For example, with A, B, C and C selected: removing C leaves A, B, and inserting
    ''' before B gives A, C, B. Reselecting is needed because the removal clears the selection.
    ''' </summary>
    Private Sub Button_Click_17(sender As Object, e As RoutedEventArgs)
        Dim cIndex As Integer = StoryGroupeListBox.SelectedIndex
        If cIndex > 0 Then
            Dim cItem As XElement = StoryGroupeListBox.SelectedItem
            Dim cParent As XElement = cItem.Parent
            cItem.Remove()
            cParent.Elements.ElementAt(cIndex - 1).AddBeforeSelf(cItem)
            StoryGroupeListBox.SelectedItem = cItem
        End If
    End Sub

    Private Sub Button_Click_18(sender As Object, e As RoutedEventArgs)
        Dim cIndex As Integer = StoryGroupeListBox.SelectedIndex
        If cIndex > -1 Then
            Dim cItem As XElement = StoryGroupeListBox.SelectedItem
            Dim cParent As XElement = cItem.Parent
            ' The last volume cannot move down. After the removal, ElementAt(cIndex) is the former
            ' next sibling. For example, with A, B, C and A selected: removing A leaves B, C, and
            ' inserting after B gives B, A, C.
            If cIndex < cParent.Elements.Count - 1 Then
                cItem.Remove()
                cParent.Elements.ElementAt(cIndex).AddAfterSelf(cItem)
                StoryGroupeListBox.SelectedItem = cItem
            End If
        End If
    End Sub

    Private Sub Button_Click_19(sender As Object, e As RoutedEventArgs)
        Dim cVolume As XElement = StoryGroupeListBox.SelectedItem
        If Not IsNothing(cVolume) Then
            Dim cNewItem As String = InputBox("请输入新故事的标题：", "", 25)
            If cNewItem = "" Then Exit Sub
            ' The new story is tied to the selected volume through the volume's i attribute.
            My.Application.Project.CreatNewStory(cNewItem, cVolume.@i.ToString, -1, "")
        End If
    End Sub

    Private Sub Button_Click_20(sender As Object, e As RoutedEventArgs)
        Dim cList As New List(Of XElement)
        For Each item In StoryItemListBox.Items
            Dim cListBoxItem As ListBoxItem = StoryItemListBox.ItemContainerGenerator.ContainerFromItem(item)
            Dim ContentPresenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(cListBoxItem)
            Dim DataTemplate As DataTemplate = ContentPresenter.ContentTemplate
            Dim Button As Primitives.ToggleButton = DataTemplate.FindName("SelectedButton", ContentPresenter)
            If Button.IsChecked = True Then
                cList.Add(item)
            End If
        Next
        Dim cCount As Integer = cList.Count
        ' Deletes the checked stories after confirmation. Nothing is removed when none is checked.
        If cCount > 0 AndAlso (MsgBox("确实要删除这" & cCount & "个故事吗？开发者建议您只是废弃故事！", True, False)) Then
            For Each item In cList
                item.Remove()
            Next
        End If
    End Sub

    Private Sub Button_Click_21(sender As Object, e As RoutedEventArgs)
        Dim cList As New List(Of XElement)
        Dim cI As Integer = -1
        Dim cIndexs As New List(Of Integer)
        For Each item In StoryItemListBox.Items
            cI += 1
            Dim cListBoxItem As ListBoxItem = StoryItemListBox.ItemContainerGenerator.ContainerFromItem(item)
            Dim ContentPresenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(cListBoxItem)
            Dim DataTemplate As DataTemplate = ContentPresenter.ContentTemplate
            Dim Button As Primitives.ToggleButton = DataTemplate.FindName("SelectedButton", ContentPresenter)
            If Button.IsChecked = True Then
                cList.Add(item)
                cIndexs.Add(cI)
            End If
        Next
        ' Nothing happens when no story is checked or when all of them are, since a full block has
        ' nowhere to go.
        If cList.Count = 0 Or cList.Count = StoryItemListBox.Items.Count Then Exit Sub
        Dim cCanMove As Boolean = True
        For i As Integer = 1 To cIndexs.Count - 1
            ' Indices are collected in ascending order, so the block is contiguous exactly when
            ' each step is 1. For example, 1, 2, 4 fails on 4 - 2.
            cCanMove = cCanMove And cIndexs.ElementAt(i) - cIndexs.ElementAt(i - 1) = 1
        Next
        If Not cCanMove Then
            MsgBox("只能够移动一组连续选择的故事哦！", False, False)
            Exit Sub
        End If
        cI = cIndexs.First
        If cI = 0 Then Exit Sub
        ' Shifts the block up by moving the single item above it to just after the block's last
        ' item. For example, with items 0 to 4 and 2, 3 checked, item 1 moves and the order
        ' becomes 0, 2, 3, 1, 4. This relies on list order matching sibling order in the XML.
        Dim cPrevious As XElement = StoryItemListBox.Items(cI - 1)
        Dim cLastOneCurrent As XElement = cList.Last
        cPrevious.Remove()
        cLastOneCurrent.AddAfterSelf(cPrevious)
    End Sub

    Private Sub Button_Click_22(sender As Object, e As RoutedEventArgs)
        Dim cList As New List(Of XElement)
        Dim cI As Integer = -1
        Dim cIndexs As New List(Of Integer)
        For Each item In StoryItemListBox.Items
            cI += 1
            Dim cListBoxItem As ListBoxItem = StoryItemListBox.ItemContainerGenerator.ContainerFromItem(item)
            Dim ContentPresenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(cListBoxItem)
            Dim DataTemplate As DataTemplate = ContentPresenter.ContentTemplate
            Dim Button As Primitives.ToggleButton = DataTemplate.FindName("SelectedButton", ContentPresenter)
            If Button.IsChecked = True Then
                cList.Add(item)
                cIndexs.Add(cI)
            End If
        Next
        Dim itemCount As Integer = StoryItemListBox.Items.Count
        If cList.Count = 0 Or cList.Count = itemCount Then Exit Sub
        Dim cCanMove As Boolean = True
        For i As Integer = 1 To cIndexs.Count - 1
            cCanMove = cCanMove And cIndexs.ElementAt(i) - cIndexs.ElementAt(i - 1) = 1
        Next
        If Not cCanMove Then
            MsgBox("只能够移动一组连续选择的故事哦！", False, False)
            Exit Sub
        End If
        cI = cIndexs.Last
        If cI = itemCount - 1 Then Exit Sub
        ' Mirror of the up move: the item just below the block goes before the block's first item.
        ' For example, with 1, 2 checked among 0 to 4, the order becomes 0, 3, 1, 2, 4. A block
        ' already at the end stays put.
        Dim cNext As XElement = StoryItemListBox.Items(cI + 1)
        Dim cFirstOneCurrent As XElement = cList.First
        cNext.Remove()
        cFirstOneCurrent.AddBeforeSelf(cNext)
    End Sub


    Private Sub TextBlock_MouseLeftButtonUp_1(sender As Object, e As Input.MouseButtonEventArgs)
        ' Opens the editor for the clicked record, keyed FR followed by its i attribute, so i = 12
        ' gives FR12. The story handler below builds its key with FS in the same way.
        Dim cElement As XElement = DirectCast(DirectCast(sender, FrameworkElement).DataContext, XElement)
        Dim cId As Integer = cElement.@i
        My.Application.Project.OpenEditWindow("FR" & cId.ToString).TryAct
    End Sub

    Private Sub TextBlock_MouseLeftButtonUp_2(sender As Object, e As Input.MouseButtonEventArgs)
        Dim cElement As XElement = DirectCast(DirectCast(sender, FrameworkElement).DataContext, XElement)
        Dim cId As Integer = cElement.@i
        My.Application.Project.OpenEditWindow("FS" & cId.ToString).TryAct
    End Sub

End Class
