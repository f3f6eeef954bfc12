' Adds story volumes and stories to the project's XML. AddIndexState swaps the "add volume" button
' for a name-entry border and back, cross-fading the two. The host supplies CurrentParentItem, the
' XML element holding the stories, and optionally CurrentSelectedItem. The story button turns the
' radio buttons and the selection into an insert index for CreatNewStory. Successful adds clear
' the inputs and raise SucceedToAddStoryIndex or SucceedToAddStory. F1–F10 in the text boxes read
' or store quick-input slots.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xml.Linq

Public Class StoryFillMoeEditor

    ''' <summary>
    ''' The setter stores the value and then cross-fades. True hides AddIndexButton and shows
    ''' AddIndexBorder; False does the reverse. The outgoing element fades over 0–0.2 s and
    ''' collapses at 0.2 s. The incoming one turns visible at 0.1 s and fades in from 0.1 to 0.3 s,
    ''' so both overlap briefly. Setting the same value replays the animation.
    ''' </summary>
    Private Property AddIndexState As Boolean
        Set(ByVal value As Boolean)
            _AddIndexState = value
            If AddIndexState = True Then
                Dim ShowButtonAniX As New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.2)))
                ShowButtonAniX.BeginTime = TimeSpan.FromSeconds(0.1)
                Dim HideButtonAniX As New DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.2)))

                Dim ShowButtonAniY As New ObjectAnimationUsingKeyFrames()
                ShowButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Visible, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.1))))

                Dim HideButtonAniY As New ObjectAnimationUsingKeyFrames()
                HideButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Collapsed, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))

                ' BeginAnimation replaces any animation running on that property. Because From is
                ' given explicitly, a quick toggle snaps to 1 or 0 before fading.
                AddIndexButton.BeginAnimation(UIElement.OpacityProperty, HideButtonAniX)
                AddIndexButton.BeginAnimation(UIElement.VisibilityProperty, HideButtonAniY)

                AddIndexBorder.BeginAnimation(UIElement.OpacityProperty, ShowButtonAniX)
                AddIndexBorder.BeginAnimation(UIElement.VisibilityProperty, ShowButtonAniY)
            Else
                Dim ShowButtonAniX As New DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.2)))
                ShowButtonAniX.BeginTime = TimeSpan.FromSeconds(0.1)
                Dim HideButtonAniX As New DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.2)))

                Dim ShowButtonAniY As New ObjectAnimationUsingKeyFrames()
                ShowButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Visible, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.1))))

                Dim HideButtonAniY As New ObjectAnimationUsingKeyFrames()
                HideButtonAniY.KeyFrames.Add(New DiscreteObjectKeyFrame(Visibility.Collapsed, KeyTime.FromTimeSpan(TimeSpan.FromSeconds(0.2))))

                AddIndexButton.BeginAnimation(UIElement.OpacityProperty, ShowButtonAniX)
                AddIndexButton.BeginAnimation(UIElement.VisibilityProperty, ShowButtonAniY)

                AddIndexBorder.BeginAnimation(UIElement.OpacityProperty, HideButtonAniX)
                AddIndexBorder.BeginAnimation(UIElement.VisibilityProperty, HideButtonAniY)

            End If
        End Set
        Get
            Return _AddIndexState
        End Get
    End Property
    Private _AddIndexState As Boolean

    ''' <summary>
    ''' The default is Nothing. The getter's TryCast also yields Nothing for a non-XElement value,
    ''' and the story button treats that as a system error.
    ''' </summary>
    Public Shared ReadOnly CurrentParentItemProperty As DependencyProperty = DependencyProperty.Register("CurrentParentItem", GetType(XElement), GetType(StoryFillMoeEditor), New PropertyMetadata(Nothing))

    Public Property CurrentParentItem As XElement
        Set(value As XElement)
            SetValue(CurrentParentItemProperty, value)
        End Set
        Get
            Return TryCast(GetValue(CurrentParentItemProperty), XElement)
        End Get
    End Property

    ''' <summary>
    ''' This property is used only as an anchor for the insert position. A story that is not a
    ''' direct child of CurrentParentItem is never matched, so the new story is appended.
    ''' </summary>
    Public Shared ReadOnly CurrentSelectedItemProperty As DependencyProperty = DependencyProperty.Register("CurrentSelectedItem", GetType(XElement), GetType(StoryFillMoeEditor), New PropertyMetadata(Nothing))

    Public Property CurrentSelectedItem As XElement
        Set(value As XElement)
            SetValue(CurrentSelectedItemProperty, value)
        End Set
        Get
            Return TryCast(GetValue(CurrentSelectedItemProperty), XElement)
        End Get
    End Property

    Public Event SucceedToAddStoryIndex(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SucceedToAddStory(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Both the confirm button and Enter in the name box call this. Empty text shows a message and
    ''' leaves the entry border open. On success it clears the box, folds the border back and raises
    ''' SucceedToAddStoryIndex.
    ''' </summary>
    Private Sub AddToIndex()
        Dim Text As String = Me.AddIndexTextBox.Text
        If Not Text = "" Then
            My.Application.Project.AddNewStoryIndexGroupe(Text)
            AddIndexTextBox.Text = ""
            AddIndexState = False
            RaiseEvent SucceedToAddStoryIndex(Me, New EventArgs())
        Else
            DialoadFunction.MsgBox("请输入故事卷名称！", False, False)
        End If
    End Sub
    ''' <summary>
    ''' Cancel clears the name and folds back without adding anything.
    ''' </summary>
    Private Sub Button_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.AddIndexTextBox.Text = ""
        AddIndexState = False
    End Sub
    Private Sub Button_Click_2(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        AddToIndex()
    End Sub

    Private Sub AddIndexButton_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        AddIndexState = True
    End Sub

    Private Sub Button_Click_3(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Both checks return before any project call, so nothing changes on a missing title or
        ' parent.
        Dim Title As String = TitelTextBox1.Text
        If Title = "" Then
            DialoadFunction.MsgBox("请输入故事标题！", False, False)
            Return
        End If
        If IsNothing(CurrentParentItem) Then
            DialoadFunction.MsgBox("系统出错，添加失败", False, False)
            Return
        End If
        Dim Index As Integer = -1
        Dim SelectedStory As XElement = CurrentSelectedItem
        ' InsertBeforeRadioButton or InsertAfterRadioButton asks for a position next to the
        ' selected story. With nothing selected, the position search is skipped.
        Dim InsertNearSelected = AppendRadioButton.IsChecked = False

        If IsNothing(SelectedStory) Then InsertNearSelected = False
        If InsertNearSelected = True Then
            Dim Position As Integer = -1
            ' Position counts direct child elements from 0. Node.Equals is reference equality for
            ' XElement, so the selected item must be the very element in this tree.
            For Each Node In CurrentParentItem.Elements
                Position += 1
                If Node.Equals(SelectedStory) Then
                    Index = Position
                    Exit For
                Else
                    Continue For
                End If
            Next
        End If
        ' With the selected story as the third child (Index 2), InsertBeforeRadioButton gives 2
        ' and InsertAfterRadioButton gives 3. With no selected story found, Index stays -1,
        ' which appends.
        If InsertAfterRadioButton.IsChecked AndAlso Index > -1 Then
            Index += 1
        End If
        ' CreatNewStory returns -1 on failure. The inputs are cleared only on success, so the user
        ' can retry with the same text.
        Dim NewStoryId As Integer = My.Application.Project.CreatNewStory(Title, CurrentParentItem, Index, TextBox1.Text)
        If NewStoryId = -1 Then
            DialoadFunction.MsgBox("系统出错，添加失败", False, False)
        Else
            TextBox1.Text = ""
            TitelTextBox1.Text = ""
            RaiseEvent SucceedToAddStory(Me, New EventArgs())
        End If
    End Sub

    Private Sub TextBox_KeyUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' KeyUp is used, so the volume is added when Enter is released.
        If e.Key = Input.Key.Enter Then
            AddToIndex()
        End If
    End Sub

    Private Sub TextBox1_KeyUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Input.Key = If(e.Key = Input.Key.System, e.SystemKey, e.Key)
        ' The F1 to F10 keys are consecutive in the Key enum, so pressedKey - Key.F1 + 1 gives
        ' slots 1 to 10. Both text boxes share this handler, so the slot is read from or written
        ' to whichever box raised the event.
        If pressedKey >= Input.Key.F1 And pressedKey <= Input.Key.F10 Then
            Dim k As TextBox = sender
            ' As an example, Ctrl+F3 stores the box's selected text in slot 3, while F3 alone
            ' passes slot 3 and the box to InstrQuickInput.
            If e.KeyboardDevice.IsKeyDown(Input.Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Input.Key.RightCtrl) Then
                My.Application.Project.SetQuickInputKey(CByte(pressedKey - Input.Key.F1 + 1), k.SelectedText)
            Else
                My.Application.Project.InstrQuickInput(CByte(pressedKey - Input.Key.F1 + 1), k)
            End If
        End If

    End Sub
End Class
