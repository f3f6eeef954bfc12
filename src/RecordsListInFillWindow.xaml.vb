' Shows one level of the records index with the records under it, keeping two read-only dependency
' properties: SelectedParent for the level chosen in the parent lists and SelectedItem for the
' record chosen in RecordListbox. Each property's change callback raises its own bubbling routed
' event carrying the old and new elements. Clicking a Border or Grid bound to a level makes it the
' DataContext and SelectedParent and drops the record selection. A second click on a record within
' 500 ms opens an edit window through the project, timed by a one-shot timer created on load.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Xml.Linq

Public Class RecordsListInFillWindow

    Private Sub Border_MouseLeftButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim data = CType(sender, Border).DataContext
        DataContext = data
        SelectedParent = CType(data, XElement)
        ' Cleared directly here, whereas the Grid handler clears it through RecordListbox, whose
        ' SelectionChanged then sets Nothing.
        SelectedItem = Nothing
        e.Handled = True
    End Sub

    Private Shared ReadOnly SelectedItemPropertyKey _
        As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("SelectedItem", _
        GetType(XElement), GetType(RecordsListInFillWindow),
        New PropertyMetadata(Nothing, AddressOf SelectedItemChangedCallback))
    Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble, _
        GetType(RoutedPropertyChangedEventHandler(Of XElement)), GetType(RecordsListInFillWindow))

    Public Property SelectedItem As XElement
        Get
            Return GetValue(SelectedItemPropertyKey.DependencyProperty)
        End Get
        Private Set(ByVal value As XElement)
            SetValue(SelectedItemPropertyKey, value)
        End Set
    End Property
    Private Shared Sub SelectedItemChangedCallback( _
        ByVal obj As DependencyObject, _
        ByVal args As DependencyPropertyChangedEventArgs)
        Dim instance As RecordsListInFillWindow = CType(obj, RecordsListInFillWindow)
        instance.RaiseEvent( _
            New RoutedPropertyChangedEventArgs(Of XElement)( _
                CType(args.OldValue, XElement), CType(args.NewValue, XElement), _
                SelectedItemChangedEvent))
    End Sub
    Public Custom Event SelectedItemChanged As RoutedPropertyChangedEventHandler(Of XElement)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.AddHandler(SelectedItemChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.RemoveHandler(SelectedItemChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, _
                   ByVal e As RoutedPropertyChangedEventArgs(Of XElement))
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Tracks the level rather than a record, and is set only by the parent clicks and by the
    ''' DataContext given before loading.
    ''' </summary>
    Private Shared ReadOnly SelectedParentPropertyKey _
        As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("SelectedParent", _
        GetType(XElement), GetType(RecordsListInFillWindow),
        New PropertyMetadata(Nothing, AddressOf SelectedParentChangedCallback))
    Public Shared ReadOnly SelectedParentChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedParentChanged", RoutingStrategy.Bubble, _
        GetType(RoutedPropertyChangedEventHandler(Of XElement)), GetType(RecordsListInFillWindow))
    Public Property SelectedParent As XElement
        Get
            Return GetValue(SelectedParentPropertyKey.DependencyProperty)
        End Get
        Private Set(ByVal value As XElement)
            SetValue(SelectedParentPropertyKey, value)
        End Set
    End Property
    Private Shared Sub SelectedParentChangedCallback( _
        ByVal obj As DependencyObject, _
        ByVal args As DependencyPropertyChangedEventArgs)
        Dim instance As RecordsListInFillWindow = CType(obj, RecordsListInFillWindow)
        instance.RaiseEvent( _
            New RoutedPropertyChangedEventArgs(Of XElement)( _
                CType(args.OldValue, XElement), CType(args.NewValue, XElement), _
                SelectedParentChangedEvent))
    End Sub
    Public Custom Event SelectedParentChanged As RoutedPropertyChangedEventHandler(Of XElement)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.AddHandler(SelectedParentChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of XElement))
            Me.RemoveHandler(SelectedParentChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, _
                   ByVal e As RoutedPropertyChangedEventArgs(Of XElement))
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub RecordsListInFillWindow_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' After loading, SelectedParent moves only with clicks, so a DataContext set from outside
        ' then leaves it unchanged.
        If Not IsLoaded Then
            Dim dt As Object = DataContext
            If (Not IsNothing(dt)) AndAlso (TypeOf dt Is XElement) Then
                Dim x As XElement = CType(dt, XElement)
                If x.Name = Namespaces.RecordsIndex_Namespace.GetName("i") Then
                    SelectedParent = x
                End If
            End If
        End If
    End Sub

    Public Sub ReloadData()
        ItemListbox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
        ParentListbox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
        ' All three ItemsSource bindings must exist, since GetBindingExpression returns Nothing
        ' for an unbound list.
        RecordListbox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End Sub

    Private Sub Grid_MouseLeftButtonDown_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Marking the press handled stops it bubbling further up the tree.
        e.Handled = True
    End Sub

    Private Sub RecordListbox_SelectionChanged_1(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim LB As ListBox = CType(sender, ListBox)
        Dim data As XElement = LB.SelectedItem
        ' A cleared or empty selection leaves no record chosen rather than falling back to the
        ' level.
        If Not ((LB.SelectedIndex = -1) Or (IsNothing(data))) Then
            SelectedItem = data
        Else
            SelectedItem = Nothing
        End If
        e.Handled = True
    End Sub

    Private Sub Grid_MouseLeftButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim data = CType(sender, Grid).DataContext
        DataContext = data
        SelectedParent = CType(data, XElement)
        RecordListbox.SelectedIndex = -1
        e.Handled = True
    End Sub

    Private WithEvents DoubleClickTimer As System.Timers.Timer
    ''' <summary>
    ''' Counts clicks in the current window, 0 when none is pending and 1 after a first click; the
    ''' timer resets it.
    ''' </summary>
    Private _DoubleClickClickTime As Integer = 0
    ''' <summary>
    ''' Set once a double click has opened a window, and blocks further opens until the timer
    ''' elapses.
    ''' </summary>
    Private DisableDouble As Boolean
    ''' <summary>
    ''' 每次单击调用一次，返回True时才是双击
    ''' </summary>
    Private Function DoubleClickClickTime() As Boolean
        ' Example: clicks at 0 ms and 300 ms return False then True, and a third at 600 ms counts
        ' as a new first click, since each click restarts the 500 ms window.
        Dim CacluateCount As Integer = _DoubleClickClickTime + 1
        If CacluateCount = 1 Then
            _DoubleClickClickTime = CacluateCount
            ' Restarted, so a timer still running from an earlier click gives this click a full
            ' 500 ms.
            DoubleClickTimer.Stop()
            DoubleClickTimer.Start()
        ElseIf CacluateCount > 1 Then
            _DoubleClickClickTime = 0
            DoubleClickTimer.Stop()
            DoubleClickTimer.Start()
            Return True
        End If
        Return False
    End Function

    Private Sub DoubleClickTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles DoubleClickTimer.Elapsed
        ' Elapsed runs on a pool thread, so the reset is done on the UI thread, where the clicks
        ' are counted.
        Dispatcher.Invoke(Sub()
                              _DoubleClickClickTime = 0
                              DisableDouble = False
                          End Sub)
    End Sub

    Private Sub Border_MouseLeftButtonUp_2(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim DoubleResult = DoubleClickClickTime()
        ' Rapid clicks at 0, 200, 400 and 600 ms open one window at 200 ms; the click at 600 ms is
        ' again a second click, but DisableDouble is still set because every click restarted the
        ' timer, so it clears only 500 ms after the last click.
        If DoubleResult And (Not DisableDouble) Then
            Dim data = CType(sender, Border).DataContext
            ' A record that is not an XElement neither opens a window nor sets DisableDouble.
            If TypeOf data Is XElement Then
                ' The name passed is FR followed by the record's i attribute; a missing attribute
                ' reads as Nothing, leaving just FR.
                My.Application.Project.OpenEditWindow("FR" & CType(data, XElement).@i).TryAct()
                DisableDouble = True
            End If
        End If
    End Sub

    Private Sub UserControl_Loaded_1(sender As Object, e As System.Windows.RoutedEventArgs)
        ' One timer serves every load. It does not repeat: each click restarts it.
        If Not IsNothing(DoubleClickTimer) Then Return
        DoubleClickTimer = New System.Timers.Timer With {.AutoReset = False}
        ' The longest gap allowed between the two clicks of a double click.
        DoubleClickTimer.Interval = 500
    End Sub
End Class
