' Makes a list box whose selection follows the mouse. Hovering an item selects it, and each real
' selection change is stored in _SelectedIndex and raised again as SelectedChanged. A border
' overlay collapses when clicked and shows again when the pointer leaves the list.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Public Class StoryEditStatesShow

    Public Event SelectedChanged(ByVal sender As Object, ByVal e As EventArgs)
    Private Sub ListBox_SelectionChanged_1(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim ListBox As ListBox = sender
        ' A cleared selection is put back to the first item, so subscribers never see -1. The
        ' reassignment raises SelectionChanged again, and that second pass takes the Else branch.
        If ListBox.SelectedIndex = -1 Then
            ListBox.SelectedIndex = 0
        Else
            _SelectedIndex = ListBox.SelectedIndex
            RaiseEvent SelectedChanged(Me, e)
        End If
    End Sub
    Private _SelectedIndex As Integer
    Public Property SelectedIndex As Integer
        Get
            Return _SelectedIndex
        End Get
        Set(ByVal value As Integer)
            _SelectedIndex = value
            ' ListBox1 is written only when its index differs, which avoids a needless selection
            ' change.
            If Not ListBox1.SelectedIndex = value Then
                ListBox1.SelectedIndex = value
            End If
        End Set
    End Property

    Private Sub ListBoxItem_MouseEnter_1(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Dim Item As ListBoxItem = sender
        ' Hovering alone selects the item, so SelectedChanged fires with no click.
        Item.IsSelected = True
    End Sub

    Private Sub Border_MouseLeftButtonDown_1(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim Border As Border = sender
        Border.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub ListBox_MouseLeave_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Border1.Visibility = Windows.Visibility.Visible
    End Sub
End Class
