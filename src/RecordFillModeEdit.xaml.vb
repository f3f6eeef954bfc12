' A WPF control for adding, under CurrentParentItem, either a named record index group or a new
' record with a title and body. AddIndexState swaps the add-index button for the name-entry border
' with a short fade. The index name can be confirmed with Enter or a button, and resetting the
' state clears the name. Both kinds of addition raise SucceedToAddRecordsIndex only after the
' project call returns, so listeners can refresh the tree. In the body text box, F1 to F10 store
' the selected text as that quick-input key when Ctrl is held, and otherwise insert the stored
' text.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Partial Public Class RecordFillModeEdit : Inherits UserControl
    ''' <summary>
    ''' Holds the XML element that new index groups and records are attached to. Both add paths
    ''' refuse to run while it is Nothing.
    ''' </summary>
    Public Shared ReadOnly CurrentParentItemProperty As DependencyProperty = DependencyProperty.Register("CurrentParentItem", GetType(XElement), GetType(RecordFillModeEdit), New PropertyMetadata(Nothing))
    Public Delegate Sub SucceedToAddRecordsIndexEventHandler(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Backing field for AddIndexState. The field is written before any animation starts, so the
    ''' getter reflects the new state right away.
    ''' </summary>
    Private _AddIndexState As Boolean
    Public Property CurrentParentItem As XElement
        Get
            Return TryCast(Me.GetValue(CurrentParentItemProperty), XElement)
        End Get
        Set(value As XElement)
            Me.SetValue(CurrentParentItemProperty, value)
        End Set
    End Property
    Public Event SucceedToAddRecordsIndex As SucceedToAddRecordsIndexEventHandler
    ''' <summary>
    ''' True shows the name-entry border and hides the add-index button, and False does the reverse.
    ''' The outgoing element fades from 1 to 0 over 0.2 s and is collapsed at 0.2 s. The incoming
    ''' element becomes Visible at 0.1 s and fades from 0 to 1 between 0.1 s and 0.3 s. For example,
    ''' at 0.15 s both elements are visible, at roughly 0.25 and 0.25 opacity.
    ''' </summary>
    Private Property AddIndexState As Boolean
        Get
            Return _AddIndexState
        End Get
        Set(value As Boolean)
            _AddIndexState = value
            If AddIndexState Then
                Dim ShowButtonAniX As DoubleAnimation = New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.2)))
                ShowButtonAniX.BeginTime = TimeSpan.FromSeconds(0.1)
                Dim HideButtonAniX As DoubleAnimation = New DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.2)))

                Dim ShowButtonAniY As ObjectAnimationUsingKeyFrames = New ObjectAnimationUsingKeyFrames()
                ShowButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(System.Windows.Visibility.Visible, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.1))))
                Dim HideButtonAniY As ObjectAnimationUsingKeyFrames = New ObjectAnimationUsingKeyFrames()
                HideButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(System.Windows.Visibility.Collapsed, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))
                ' Starting a new animation on the same property replaces the one already running,
                ' so toggling quickly takes effect without waiting for the earlier fade to end.
                AddIndexButton.BeginAnimation(OpacityProperty, HideButtonAniX)
                AddIndexButton.BeginAnimation(VisibilityProperty, HideButtonAniY)
                AddIndexBorder.BeginAnimation(OpacityProperty, ShowButtonAniX)
                AddIndexBorder.BeginAnimation(VisibilityProperty, ShowButtonAniY)
            Else
                Dim ShowButtonAniX As DoubleAnimation = New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.2)))
                ShowButtonAniX.BeginTime = TimeSpan.FromSeconds(0.1)
                Dim HideButtonAniX As DoubleAnimation = New DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.2)))
                Dim ShowButtonAniY As ObjectAnimationUsingKeyFrames = New ObjectAnimationUsingKeyFrames()
                ShowButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(System.Windows.Visibility.Visible, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.1))))
                Dim HideButtonAniY As ObjectAnimationUsingKeyFrames = New ObjectAnimationUsingKeyFrames()
                HideButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(System.Windows.Visibility.Collapsed, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))
                AddIndexButton.BeginAnimation(OpacityProperty, ShowButtonAniX)
                AddIndexButton.BeginAnimation(VisibilityProperty, ShowButtonAniY)
                AddIndexBorder.BeginAnimation(OpacityProperty, HideButtonAniX)
                AddIndexBorder.BeginAnimation(VisibilityProperty, HideButtonAniY)
            End If
        End Set
    End Property

    Private Sub AddToIndex()
        Dim temptext As String = AddIndexTextBox.Text
        ' An empty name and a missing parent both show the same prompt, and nothing is added.
        If temptext = "" OrElse IsNothing(CurrentParentItem) Then
            DialoadFunction.MsgBox("请输入索引目录名称！", False, False)
        Else
            My.Application.Project.AddNewRecordIndexGroupe(temptext, CurrentParentItem)
            ' The text box is cleared and the border hidden only on success, so after a rejected
            ' attempt the typed name stays for correction.
            AddIndexTextBox.Text = ""
            AddIndexState = False
            RaiseEvent SucceedToAddRecordsIndex(Me, New EventArgs())
        End If
    End Sub

    Private Sub AddIndexButton_Click_1(sender As Object, e As RoutedEventArgs)
        AddIndexState = True
    End Sub

    ''' <summary>
    ''' Cancel path: it discards the typed name and returns to the add-index button without adding
    ''' anything.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        AddIndexTextBox.Text = ""
        AddIndexState = False
    End Sub

    Private Sub TextBox_KeyUp_1(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            AddToIndex()
        End If
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        AddToIndex()
    End Sub
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Dim tempText As String = TitelTextBox1.Text
        ' The title is required, but the body from TextBox1 may be empty.
        If tempText = "" Then
            DialoadFunction.MsgBox("请输入档案项目名称！", False, False)
            Exit Sub

        End If
        If IsNothing(CurrentParentItem) Then
            DialoadFunction.MsgBox("系统出错，添加失败。", False, False)
            Exit Sub
        End If
        ' Both text boxes are cleared only after the record is created, so a failed call leaves
        ' the input in place.
        My.Application.Project.CreatNewRecord(tempText, CurrentParentItem, -1, Me.TextBox1.Text)
        Me.TextBox1.Text = ""
        Me.TitelTextBox1.Text = ""
        RaiseEvent SucceedToAddRecordsIndex(Me, New EventArgs())
    End Sub

    Private Sub TextBox1_KeyUp_1(sender As Object, e As KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Key = If(e.Key = Key.System, e.SystemKey, e.Key)
        ' F1 to F10 are consecutive Key values, so pressedKey - Key.F1 + 1 gives 1 to 10, matching
        ' IDKey. For example, F3 gives 3.
        If pressedKey >= Key.F1 And pressedKey <= Key.F10 Then
            ' The handler assumes it is attached to a TextBox, since sender is converted directly.
            Dim tempControl As TextBox = sender
            ' Either Ctrl key selects the store action, and without Ctrl the key inserts.
            If e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Key.RightCtrl) Then
                My.Application.Project.SetQuickInputKey(pressedKey - Key.F1 + 1, tempControl.SelectedText)
            Else
                ' Insertion goes through the project, which is given the text box itself rather
                ' than its text.
                My.Application.Project.InstrQuickInput(pressedKey - Key.F1 + 1, tempControl)
            End If
        End If
    End Sub


End Class
