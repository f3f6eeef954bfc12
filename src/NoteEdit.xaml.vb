' A note editor window bound to one XML note element: the constructor takes the element's ID and
' title, loads the body text from the note's file, and marks the window saved. Edits in either
' text box clear the saved flag. Save writes the body to the file and writes the title and a
' timestamp back to the element. Close(SaveState) stores the chosen save behaviour in _savestate
' before the Closing handler reads it, then reports whether Closed fired. Key handling routes
' Ctrl+S to Save and F1 to F10 to the project's quick-input slots.
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class NoteEdit
    Implements FileEdiWindow
    Dim xes As System.Xml.Linq.XElement
    Dim _savestate As SaveState = SaveState.AskUser
    Public Sub New(x As System.Xml.Linq.XElement)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        If (x.Name.Namespace = Namespaces.Notes_Namespace AndAlso x.Name.LocalName = "N") Then
            ' NoteID comes from the ID attribute and feeds FilePath and FileCode, so it must be
            ' set before the file check below.
            NoteID = x.@ID
            TitleTextBox.Text = x.Value
            If System.IO.File.Exists(Me.FilePath) Then
                ContentTextBox.Text = System.IO.File.ReadAllText(Me.FilePath)
            End If
            ' Title is set after TitleTextBox is filled, since FileHeaderText reads TitleTextBox.Text.
            Me.Title = Me.FileHeaderText
            xes = x
            ' Any TextChanged raised while filling the boxes above clears the flag, so it is set
            ' to True last and a freshly opened note counts as saved.
            _HaveSaved = True
        Else
            ' Any element that is not an N element in the notes namespace is rejected before xes
            ' is set.
            Throw New Exception("笔记编辑器打开方式不正确！您将在三秒后穿越……3……2……1")
        End If
        My.Application.SetFont(Me)
    End Sub


#Region "事件处理"

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Me._HaveSecceedCloseWindow = True
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' Only unsaved edits reach the save logic, but every close that is not cancelled removes
        ' the window from the project's collection.
        If _HaveSaved = False Then
            Select Case _savestate
                Case SaveState.AskUser
                    Select Case DialoadFunction.AskSave(Me.FileHeaderText)
                        Case AskSaveResault.Cancel
                            ' Returning here skips RemoveWindowFromCollection, so a cancelled
                            ' close leaves the window registered.
                            e.Cancel = True
                            Return
                        Case AskSaveResault.Save
                            Me.Save()
                    End Select
                Case SaveState.Save
                    Me.Save()
                Case Else
                    '不保存，也不询问
            End Select
        End If
        My.Application.Project.RemoveWindowFromCollection(Me.FileCode)
    End Sub

    Private Sub TitleTextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        _HaveSaved = False
    End Sub

    Private Sub ContentTextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        _HaveSaved = False
    End Sub

    Private Sub TextBox_KeyUp_1(sender As Object, e As KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Key = If(e.Key = Key.System, e.SystemKey, e.Key)
        ' TitleTextBox and ContentTextBox share this handler, so sender is whichever box raised the key.
        If TypeOf sender Is TextBox AndAlso ((e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Key.RightCtrl))) Then
            If e.Key = Key.S Then
                Me.Save()
            ElseIf (pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10) Then
                ' With Ctrl held, F1 to F10 stores the selected text in slot 1 to 10; for example
                ' Ctrl+F3 gives Key.F3 - Key.F1 + 1 = 3.
                My.Application.Project.SetQuickInputKey(pressedKey - Key.F1 + 1, CType(sender, TextBox).SelectedText)
            End If
        ElseIf (pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10) Then
            ' Without Ctrl, the key inserts that slot's text into whichever box raised the event.
            My.Application.Project.InstrQuickInput(pressedKey - Key.F1 + 1, CType(sender, TextBox))
        End If
    End Sub
#End Region

#Region "窗口操作"

    Private _HaveSecceedCloseWindow As Boolean '表示窗口是否成功关闭
    Public Overloads Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        ' An already saved note forces NoSave, so Closing neither asks nor writes even if the
        ' caller requested Save.
        If Me.HasSaved = False Then _savestate = SaveState Else _savestate = Author.SaveState.NoSave
        MyBase.Close()
        ' Only the Closed handler sets this flag, so a close cancelled in Closing returns False.
        Return _HaveSecceedCloseWindow
    End Function

#End Region


#Region "获取文件信息"
    Dim NoteID As Integer
    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            ' For example NoteID 7 gives "FN7", the key used when removing the window from the
            ' project collection.
            Return "FN" & NoteID
        End Get
    End Property

    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return "笔记 - " & TitleTextBox.Text
        End Get
    End Property

    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return My.Application.Project.NotePath(NoteID)
        End Get
    End Property
#End Region

#Region "文件状态"


    Dim _HaveSaved As Boolean
    Public ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            Return _HaveSaved
        End Get
    End Property

    Public ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            Return Me.IsLoaded
        End Get
    End Property


    Public Sub Save() Implements FileEdiWindow.Save
        System.IO.File.WriteAllText(Me.FilePath, ContentTextBox.Text)
        xes.Value = TitleTextBox.Text
        ' Ld records the last save time in a sortable 24-hour format.
        xes.@Ld = Now.ToString("yyyy-MM-dd HH:mm:ss")
        _HaveSaved = True
    End Sub

    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Me.IsLoad = False Then
                Me.Show()
            End If
            ' Any exception from Show or Activate is swallowed, so a failed call does nothing.
            Me.Activate()
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "显示菜单"

    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        ' A right-click toggles the menu, and the setter animates its height.
        MainMenuShow = Not MainMenuShow
    End Sub

    Dim _MainMenuShow As Boolean
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(value As Boolean)
            If value Then
                ' The animation has no From value, so it starts at the current height, and a
                ' toggle made mid-animation reverses from where the menu is.
                Me.MainMenu.BeginAnimation(Border.HeightProperty, New DoubleAnimation(50, New System.Windows.Duration(TimeSpan.FromSeconds(0.3))))
            Else
                Me.MainMenu.BeginAnimation(Border.HeightProperty, New DoubleAnimation(0, New System.Windows.Duration(TimeSpan.FromSeconds(0.3))))
            End If
            ' The flag changes at once, before the 0.3 second animation finishes.
            _MainMenuShow = value
        End Set
    End Property

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Save()
    End Sub
#End Region

End Class
