' Lets the user walk a tree of elements named i in the records-index namespace. DataContext holds
' the level currently shown, and SelectedItem holds the element last chosen. Choosing a list item
' that has child i elements steps into it, while a childless item is selected without leaving the
' current level. Clicking a bound Border jumps back to that element. Every SelectedItem change
' passes through the read-only dependency property, whose callback raises the bubbling
' SelectedItemChanged event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Xml.Linq
Public Class RecordIndexSelector

    Private Sub Border_MouseLeftButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim data = CType(sender, Border).DataContext
        DataContext = data
        ' Setting DataContext already made the DataContextChanged handler set SelectedItem when
        ' the element is named i, and this line also covers other names. An equal value raises no
        ' second event, because the property callback runs only on a real change.
        SelectedItem = CType(data, XElement)
        ' The SelectionChanged raised here has index -1, for which the handler sets SelectedItem
        ' to the DataContext, the same ancestor.
        ItemListbox.SelectedIndex = -1
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Only this class can write the value, through the private setter; outside code reads it or
    ''' listens to SelectedItemChanged.
    ''' </summary>
    Private Shared ReadOnly SelectedItemPropertyKey _
        As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("SelectedItem", _
        GetType(XElement), GetType(RecordIndexSelector),
        New PropertyMetadata(Nothing, AddressOf SelectedItemChangedCallback))
    Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble, _
        GetType(RoutedPropertyChangedEventHandler(Of XElement)), GetType(RecordIndexSelector))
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
        Dim instance As RecordIndexSelector = CType(obj, RecordIndexSelector)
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

    Private Sub ListBox_SelectionChanged_1(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim LB As ListBox = CType(sender, ListBox)
        Dim data As XElement = LB.SelectedItem
        ' Example: picking a folder with two child i elements makes it both the shown level and
        ' SelectedItem, while picking a record with none changes only SelectedItem.
        If Not ((LB.SelectedIndex = -1) Or (IsNothing(data))) Then
            If data.Elements(Namespaces.RecordsIndex_Namespace.GetName("i")).Count > 0 Then
                DataContext = data
            End If
            SelectedItem = data
        Else
            ' A cleared selection, as when the selected folder is deleted or moved away, falls
            ' back to the level shown.
            SelectedItem = CurrentParentItem
        End If
        e.Handled = True
    End Sub

    Private Sub RecordIndexSelector_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' SelectedItem follows every DataContext, including those a window sets after loading.
        Dim dt As Object = DataContext
        If (Not IsNothing(dt)) AndAlso (TypeOf dt Is XElement) Then
            Dim x As XElement = CType(dt, XElement)
            If x.Name = Namespaces.RecordsIndex_Namespace.GetName("i") Then
                SelectedItem = x
            End If
        End If
    End Sub
    Public ReadOnly Property CurrentParentItem As XElement
        Get
            ' Returns Nothing when no DataContext is set, and the cast throws for a DataContext
            ' that is not an XElement.
            Return CType(DataContext, XElement)
        End Get
    End Property

    Public Sub ReloadData()
        ' UpdateTarget re-reads the bound sources, so edits made to the XML in place appear; each
        ' list box needs an ItemsSource binding for GetBindingExpression to return one.
        ItemListbox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
        ParentListbox.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End Sub

    Private Sub Border_MouseLeftButtonDown_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' Selects the item on the press rather than the release by climbing from the template
            ' Border to its ContentPresenter and then to the ListBoxItem; outside that template
            ' the cast fails, the exception is swallowed and the press stays unhandled.
            CType(CType(CType(sender, Border).TemplatedParent, ContentPresenter).TemplatedParent, ListBoxItem).IsSelected = True
            e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

End Class
