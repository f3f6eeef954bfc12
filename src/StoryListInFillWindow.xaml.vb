' A WPF user control that shows story entries grouped into volumes. A group list box picks the
' current group, published as CurrentGroupe, and an item list box picks an entry, published as
' SelectedItem. Both are read-only dependency properties whose change callbacks raise bubbling
' routed events carrying the old and new XElement. The group list folds open and closed through
' the private ShowGroupeList property, which runs height, fade and visibility animations. Clicks
' on an entry are counted against a one-shot 500 ms timer created in Loaded, and a double-click
' opens that entry's edit window.
Imports System.Xml.Linq
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class StoryListInFillWindow
    ''' <summary>
    ''' 依赖属性、路由事件
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly SelectedItemPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly(NameOf(SelectedItem), GetType(XElement), GetType(StoryListInFillWindow), New PropertyMetadata(Nothing, AddressOf SelectedItemChangedCallback))
    ''' <summary>
    ''' Registered as bubbling, so handlers on any ancestor can catch it; it is raised only from
    ''' SelectedItemChangedCallback.
    ''' </summary>
    Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(NameOf(SelectedItemChanged), RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of XElement)), GetType(StoryListInFillWindow))

    ''' <summary>
    ''' Outside code can only read this, because the setter needs the private key; each real change
    ''' runs SelectedItemChangedCallback.
    ''' </summary>
    Public Property SelectedItem As XElement
        Get
            Return CType(GetValue(SelectedItemPropertyKey.DependencyProperty), XElement)
        End Get
        Private Set(value As XElement)
            SetValue(SelectedItemPropertyKey, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF calls this only when the stored value actually changes, so setting the same element
    ''' twice raises no event.
    ''' </summary>
    Private Shared Sub SelectedItemChangedCallback(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        Dim instance As StoryListInFillWindow = obj
        instance.RaiseEvent(New RoutedPropertyChangedEventArgs(Of XElement)(CType(args.OldValue, XElement), CType(args.NewValue, XElement), StoryListInFillWindow.SelectedItemChangedEvent))
    End Sub

    ''' <summary>
    ''' Add and remove go to the routed event store instead of a delegate field, so handlers
    ''' attached in XAML and in code share one list.
    ''' </summary>
    Public Custom Event SelectedItemChanged As RoutedPropertyChangedEventHandler(Of XElement)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.AddHandler(StoryListInFillWindow.SelectedItemChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.RemoveHandler(StoryListInFillWindow.SelectedItemChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of XElement))
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Follows the same pattern as SelectedItem, but tracks the group element chosen in
    ''' GroupeListBox.
    ''' </summary>
    Private Shared ReadOnly CurrentGroupePropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly(NameOf(CurrentGroupe), GetType(XElement), GetType(StoryListInFillWindow), New PropertyMetadata(Nothing, AddressOf CurrentGroupeChangedCallback))
    Public Shared ReadOnly CurrentGroupeChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(NameOf(CurrentGroupeChanged), RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of XElement)), GetType(StoryListInFillWindow))

    Public Property CurrentGroupe As XElement
        Get
            Return CType(GetValue(CurrentGroupePropertyKey.DependencyProperty), XElement)
        End Get
        Private Set(value As XElement)
            SetValue(CurrentGroupePropertyKey, value)
        End Set
    End Property

    Private Shared Sub CurrentGroupeChangedCallback(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
        Dim instance As StoryListInFillWindow = obj
        instance.RaiseEvent(New RoutedPropertyChangedEventArgs(Of XElement)(CType(args.OldValue, XElement), CType(args.NewValue, XElement), StoryListInFillWindow.CurrentGroupeChangedEvent))
    End Sub

    Public Custom Event CurrentGroupeChanged As RoutedPropertyChangedEventHandler(Of XElement)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.AddHandler(StoryListInFillWindow.CurrentGroupeChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.RemoveHandler(StoryListInFillWindow.CurrentGroupeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of XElement))
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Acts only before the control is loaded, and only when the new DataContext is a StoryIndex
    ''' element; then it selects the first group and clears the item selection. Any other value
    ''' leaves the state as it is.
    ''' </summary>
    Private Sub StoryListInFillWindow_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Not Me.IsLoaded Then
            Dim NewData As Object = DataContext
            If IsNothing(NewData) OrElse Not TypeOf NewData Is XElement Then Exit Sub
            Dim NewData_XElement As XElement = NewData
            If Not NewData_XElement.Name = Namespaces.StoryIndex_Namespace.GetName("StoryIndex") Then Exit Sub
            ' Setting index 0 runs GroupeListBox_SelectionChanged_1, which sets CurrentGroupe.
            GroupeListBox.SelectedIndex = 0
            SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' An XElement selection becomes CurrentGroupe. A null or non-XElement selection falls back to
    ''' the first entry, which runs this handler again, and any exception from that fallback is
    ''' ignored. In every case the list folds closed.
    ''' </summary>
    Private Sub GroupeListBox_SelectionChanged_1(sender As Object, e As SelectionChangedEventArgs)
        Dim SelectedGroupeItem As Object = GroupeListBox.SelectedItem
        If Not IsNothing(SelectedGroupeItem) AndAlso TypeOf SelectedGroupeItem Is XElement Then
            CurrentGroupe = SelectedGroupeItem
        Else
            Try
                GroupeListBox.SelectedIndex = 0
            Catch ex As Exception

            End Try
        End If
        ShowGroupeList = False
    End Sub

    ''' <summary>
    ''' Clearing the index runs ListBox_SelectionChanged_1, which sets SelectedItem to Nothing.
    ''' </summary>
    Friend Sub SetSelectedToNull()
        ItemListBox.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' The cast gives Nothing when the selection is cleared, so SelectedItem also follows
    ''' deselection. Picking an entry closes an open group list.
    ''' </summary>
    Private Sub ListBox_SelectionChanged_1(sender As Object, e As SelectionChangedEventArgs)
        SelectedItem = CType(CType(sender, ListBox).SelectedItem, XElement)
        If ShowGroupeList Then ShowGroupeList = False
    End Sub

    ''' <summary>
    ''' Opens the list only when it is closed, so repeated clicks do not restart the animations.
    ''' </summary>
    Private Sub SelectorTriggerBorder_MouseLeftButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        If ShowGroupeList = False Then ShowGroupeList = True
    End Sub

    Private _ShowGroupeList As Boolean

    ''' <summary>
    ''' The setter drives the fold animation. The getter only returns the flag, so reading it has no
    ''' side effect.
    ''' </summary>
    Private Property ShowGroupeList As Boolean
        Get
            Return _ShowGroupeList
        End Get
        Set(value As Boolean)
            _ShowGroupeList = value
            If value = True Then
                ' Each row is taken as 28 units high. For example, 5 groups give 140 with no
                ' scroll bar, while 12 groups are capped at 8 rows, which is 224, and the scroll
                ' bar is shown.
                Dim ItemCount As Integer = GroupeListBox.Items.Count
                Dim ListHeight As Integer = 28

                ' With one group or none there is nothing else to pick, so a message is shown
                ' instead of opening the list.
                If ItemCount > 1 Then
                    If ItemCount > 8 Then
                        ItemCount = 8
                        ScrollViewer.SetVerticalScrollBarVisibility(GroupeListBox, ScrollBarVisibility.Visible)
                    Else
                        ScrollViewer.SetVerticalScrollBarVisibility(GroupeListBox, ScrollBarVisibility.Hidden)
                    End If
                    ListHeight = ItemCount * 28
                Else
                    DialoadFunction.MsgBox("您现在没有其它的故事卷了哟！开发者建议您为您的故事分卷，以便更好的管理您的故事。", False, False)
                    ' Nothing opened, so the list counts as closed and a later click tries again.
                    _ShowGroupeList = False
                    Exit Property
                End If

                ' When opening, the header fades out over 0.1 s. The list then becomes visible and
                ' fades in over 0.2 s while the border grows over 0.3 s. The trigger and header
                ' collapse at 0.3 s, once the growth ends.
                Dim HeightAnim As New DoubleAnimation(ListHeight, New Duration(TimeSpan.FromSeconds(0.3)))
                Dim HeaderFadeAnim As New DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.1)))
                Dim ListFadeAnim As New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.2))) With {.BeginTime = TimeSpan.FromSeconds(0.1)}
                Dim ListVisibilityAnim As New ObjectAnimationUsingKeyFrames
                Dim TriggerVisibilityAnim As New ObjectAnimationUsingKeyFrames
                ListVisibilityAnim.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Visible, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.1))))
                TriggerVisibilityAnim.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Collapsed, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.3))))
                ' BeginAnimation replaces any animation already running on the same property, so a
                ' close that starts partway through opening continues from the current height.
                GroupeSelectorBorder.BeginAnimation(FrameworkElement.HeightProperty, HeightAnim)
                ShowingSelection.BeginAnimation(OpacityProperty, HeaderFadeAnim)
                GroupeListBox.BeginAnimation(OpacityProperty, ListFadeAnim)
                GroupeListBox.BeginAnimation(VisibilityProperty, ListVisibilityAnim)
                SelectorTriggerBorder.BeginAnimation(VisibilityProperty, TriggerVisibilityAnim)
                ShowingSelection.BeginAnimation(VisibilityProperty, TriggerVisibilityAnim)
            Else
                ' Closing runs the reverse. The trigger and header become visible at once, and the
                ' list fades out and is hidden at 0.2 s. The header fades back in between 0.2 and
                ' 0.3 s while the border shrinks to one row.
                Dim HeightAnim As New DoubleAnimation(28, New Duration(TimeSpan.FromSeconds(0.3)))
                Dim HeaderFadeAnim As New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.1))) With {.BeginTime = TimeSpan.FromSeconds(0.2)}
                Dim ListFadeAnim As New DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.2)))
                Dim ListVisibilityAnim As New ObjectAnimationUsingKeyFrames
                Dim TriggerVisibilityAnim As New ObjectAnimationUsingKeyFrames
                ListVisibilityAnim.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Hidden, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))
                TriggerVisibilityAnim.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Visible, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0))))
                GroupeSelectorBorder.BeginAnimation(FrameworkElement.HeightProperty, HeightAnim)
                ShowingSelection.BeginAnimation(OpacityProperty, HeaderFadeAnim)
                GroupeListBox.BeginAnimation(OpacityProperty, ListFadeAnim)
                GroupeListBox.BeginAnimation(VisibilityProperty, ListVisibilityAnim)
                SelectorTriggerBorder.BeginAnimation(VisibilityProperty, TriggerVisibilityAnim)
                ShowingSelection.BeginAnimation(VisibilityProperty, TriggerVisibilityAnim)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A second press within the timer window opens the bound entry's edit window, using "FS"
    ''' followed by its i attribute. DisableDouble then blocks further opens until the timer
    ''' elapses. Every press also selects the ListBoxItem that owns this border, found by walking
    ''' the template parents. Any failure, such as a border that is not inside that template, is
    ''' ignored.
    ''' </summary>
    Private Sub Border_MouseLeftButtonDown_1(sender As Object, e As MouseButtonEventArgs)
        Try
            If DoubleClickClickTime() And Not DisableDouble Then
                Dim BorderDataContext As Object = CType(sender, Border).DataContext
                If TypeOf BorderDataContext Is XElement Then
                    My.Application.Project.OpenEditWindow("FS" & CType(BorderDataContext, XElement).@i).TryAct()
                    DisableDouble = True
                End If
            End If
            CType(CType(CType(sender, Border).TemplatedParent, ContentPresenter).TemplatedParent, ListBoxItem).IsSelected = True
            e.Handled = True
        Catch ex As Exception 'Nothing

        End Try
    End Sub

    ''' <summary>
    ''' A right-click on the group list closes it without changing the selection, and the click is
    ''' marked handled.
    ''' </summary>
    Private Sub GroupeListBox_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        If ShowGroupeList Then ShowGroupeList = False
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Index -1 maps to the first group, and -2 or any index past the end maps to the last. For
    ''' example, with 4 groups SelectGroupe(9) selects index 3. Other negative values are passed
    ''' through unchanged.
    ''' </summary>
    Friend Sub SelectGroupe(index As Integer)
        If index = -1 Then
            index = 0
        ElseIf index = -2 Or index >= GroupeListBox.Items.Count Then
            index = GroupeListBox.Items.Count - 1
        End If
        GroupeListBox.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clause below attach to whichever Timer is assigned here.
    ''' </summary>
    Private WithEvents DoubleClickTimer As Timer
    ''' <summary>
    ''' Counts clicks since the last reset; between calls it is only ever 0 or 1.
    ''' </summary>
    Private _DoubleClickClickTime As Integer = 0
    Private DisableDouble As Boolean

    ''' <summary>
    ''' Returns True on the second click within 500 ms of the first. For clicks at 0 and 300 ms, the
    ''' first click sets the count to 1 and starts the timer. The second click resets the count to
    ''' 0, restarts the timer and returns True. If 600 ms pass instead, Elapsed has already cleared
    ''' the count, so the next click counts as a first click.
    ''' </summary>
    Private Function DoubleClickClickTime() As Boolean
        Dim getClick As Integer = _DoubleClickClickTime + 1

        If getClick = 1 Then
            _DoubleClickClickTime = getClick
            ' Restarted, so a timer still running from an earlier click gives this click a full
            ' 500 ms.
            DoubleClickTimer.Stop()
            DoubleClickTimer.Start()
        ElseIf getClick > 1 Then
            _DoubleClickClickTime = 0
            DoubleClickTimer.Stop()
            ' Restarting the timer here keeps DisableDouble set for a full interval after the
            ' double-click.
            DoubleClickTimer.Start()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, so the reset is done on the UI thread, where the clicks are
    ''' counted. Clearing DisableDouble here means an entry opened by a double-click cannot be
    ''' opened again until a full interval passes.
    ''' </summary>
    Private Sub DoubleClickTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles DoubleClickTimer.Elapsed
        ' Invoke holds the timer thread until the UI thread has run the reset.
        Dispatcher.Invoke(Sub()
                              _DoubleClickClickTime = 0
                              DisableDouble = False
                          End Sub)
    End Sub

    Private Sub UserControl_Loaded_1(sender As Object, e As RoutedEventArgs)
        ' DoubleClickTimer exists only from here on, and DoubleClickClickTime relies on it. One
        ' timer serves every load. It does not repeat: each click restarts it.
        If Not IsNothing(DoubleClickTimer) Then Return
        DoubleClickTimer = New Timer With {.Interval = 500, .AutoReset = False}
    End Sub
End Class
