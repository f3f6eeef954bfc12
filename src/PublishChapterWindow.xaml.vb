' Edits one published chapter in a WPF window. The constructor accepts only a Chapter element in
' the publish namespace, reads the chapter body from the project file for that element's id, and
' fills the number and title boxes. Typing in either box clears the saved flag. Save writes the
' body back to the file, writes the title and character count onto the element, and sets the flag
' again. On closing, the flag and the SaveState chosen by Close decide whether to ask, save or
' skip, and then the window is removed from the project's collection under its FileCode. Two
' buttons offer to save first and then export the chapter, either as indented text to the
' clipboard or as RTF.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Public Class PublishChapterWindow
    Implements FileEdiWindow
    Public Sub New(x As XElement)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        If x.Name.Namespace = Namespaces.publish_Namespace AndAlso x.Name.LocalName = "Chapter" Then
            ' PubID must be set before FilePath is read on the next lines, because FilePath is
            ' built from it.
            PubID = x.@id
            ChapterTitleTextBox.Text = x.@Titel
            If File.Exists(FilePath) Then
                ChapterTextBox.Text = File.ReadAllText(FilePath)
            Else
                ' A missing body file is created empty, so later reads and saves of FilePath find
                ' it.
                File.WriteAllText(FilePath, "")
            End If
            ' The attribute text is converted to Boolean, and a true value locks both text boxes
            ' against editing.
            If x.@Publish Then
                ChapterTitleTextBox.IsReadOnly = True
                ChapterTextBox.IsReadOnly = True
            End If
            ' Assigning the WithEvents field attaches xes_Changed, so element changes from here on
            ' refresh the number box and the window title.
            xes = x
            Me.ChapterNumberTextBox.Text = ChapterIntegerToStringConversion.Converting(xes.@Nu)
            Title = FileHeaderText
            ' Filling ChapterTitleTextBox and ChapterTextBox above raised TextChanged and cleared the
            ' flag, so a freshly loaded chapter is marked saved again here.
            _HaveSaved = True
        Else
            Throw New Exception("章节整理器打开方式不正确！您将在三秒后穿越……3……2……1")
        End If
        My.Application.SetFont(Me)
    End Sub
    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            ' For example, id 7 gives "FP7", the key that Window_Closing passes to
            ' RemoveWindowFromCollection.
            Return "FP" & PubID
        End Get
    End Property
    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            ' For example, number text "第一章" and title "起" give "定稿 - 第一章 起", which is also used
            ' as the window Title.
            Return "定稿 - " & ChapterNumberTextBox.Text & " " & ChapterTitleTextBox.Text
        End Get
    End Property
    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return My.Application.Project.PublishPath(PubID)
        End Get
    End Property

    Public ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            Return IsLoaded
        End Get
    End Property
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            ' Show is called only on a window not yet loaded, and any exception from Show or
            ' Activate is swallowed.
            If Not IsLoad Then
                Show()
            End If
            Activate()
        Catch ex As Exception

        End Try
    End Sub
    Private _HaveSaved As Boolean
    Public ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            Return _HaveSaved
        End Get
    End Property
    Private Sub ChapterTitleTextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        _HaveSaved = False
    End Sub

    Private Sub ChapterTextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        _HaveSaved = False
    End Sub

    Private Sub TextBox_KeyUp_1(sender As Object, e As KeyEventArgs)
        ' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
        Dim pressedKey As Key = If(e.Key = Key.System, e.SystemKey, e.Key)
        '//////////////////////////////////////////////////////////////////////////////////////////////////////QuickInput
        If TypeOf sender Is TextBox AndAlso (e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Key.RightCtrl)) Then
            ' With Ctrl held, S saves and F1 to F10 store the selected text in a quick input slot.
            If e.Key = Key.S Then
                Save()
            ElseIf pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10 Then
                ' The slot number is the offset from F1 plus one, so Ctrl+F3 gives 3 - 1 + 1...
                ' that is, slot 3.
                My.Application.Project.SetQuickInputKey(pressedKey - Key.F1 + 1, CType(sender, TextBox).SelectedText)
            End If
        Else
            If pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10 Then
                ' Without Ctrl, an F1 to F10 key inserts that slot's stored text into the sending
                ' text box.
                My.Application.Project.InstrQuickInput(pressedKey - Key.F1 + 1, CType(sender, TextBox))
            End If
        End If
    End Sub
    Private WithEvents xes As XElement
    Private Sub xes_Changed(sender As Object, e As XObjectChangeEventArgs) Handles xes.Changed
        ' This runs for any change to the element, including the Titel and Count writes made by
        ' Save.
        ChapterNumberTextBox.Text = ChapterIntegerToStringConversion.Converting(xes.@Nu.ToString)
        Title = FileHeaderText
    End Sub
    Private savestate As SaveState = SaveState.AskUser
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not _HaveSaved Then
            Select Case savestate
                Case SaveState.AskUser
                    Select Case DialoadFunction.AskSave(FileHeaderText)
                        Case AskSaveResault.Cancel
                            ' Cancelling exits before RemoveWindowFromCollection, so the window
                            ' stays registered and open.
                            e.Cancel = True
                            Exit Sub
                        Case AskSaveResault.Save
                            Save()
                    End Select
                Case SaveState.Save
                    Save()
            End Select
        End If
        My.Application.Project.RemoveWindowFromCollection(FileCode)
    End Sub
    Private _HaveSecceedCloseWindow As Boolean
    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        _HaveSecceedCloseWindow = True
    End Sub
    ''' <summary>
    ''' The caller's SaveState is used only when there are unsaved edits. The result is true only if
    ''' Closed fired during MyBase.Close; a cancelled Closing leaves it false.
    ''' </summary>
    Public Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        If Not HasSaved Then
            Me.savestate = SaveState
        Else
            Me.savestate = Author.SaveState.NoSave
        End If
        MyBase.Close()
        Return _HaveSecceedCloseWindow
    End Function
    Private PubID As Integer
    Public Sub Save() Implements FileEdiWindow.Save
        File.WriteAllText(FilePath, ChapterTextBox.Text)
        xes.@Titel = ChapterTitleTextBox.Text
        ' Every Char is counted, including spaces and line breaks.
        xes.@Count = (From x As Char In ChapterTextBox.Text).Count
        Title = FileHeaderText
        _HaveSaved = True
    End Sub
#Region "主工具栏显隐"
    Private _MainMenuShow As Boolean
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(value As Boolean)
            If value Then
                ' Showing animates the menu to 50 units high and hiding animates it to 0, each
                ' over 0.3 seconds.
                MainMenu.BeginAnimation(HeightProperty, New DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.3))))
            Else
                MainMenu.BeginAnimation(HeightProperty, New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3))))
            End If
            _MainMenuShow = value
        End Set
    End Property
    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        Me.MainMenuShow = Not Me.MainMenuShow
    End Sub
#End Region

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Save()
    End Sub
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        If Not HasSaved Then
            ' Declining the save prompt aborts the export.
            If DialoadFunction.MsgBox("是否保存章节？", True, True) Then
                Save()
            Else
                Exit Sub
            End If
        End If
        Dim strtext As String = ""
        strtext &= ChapterNumberTextBox.Text & " " & ChapterTitleTextBox.Text & vbCrLf
        ' Splitting on both CR and LF with empty entries removed drops blank lines. For example,
        ' "a" CR LF CR LF " b" yields the lines "    a" and "    b".
        For Each i In ChapterTextBox.Text.Split({Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
            strtext &= "    " & Trim(i) & vbCrLf
        Next
        My.Computer.Clipboard.SetText(strtext)
        DialoadFunction.MsgBox("章节已经复制到剪贴板中！", False, False)
    End Sub
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        If Not HasSaved Then
            If DialoadFunction.MsgBox("是否保存章节？", True, True) Then
                Save()
            Else
                Exit Sub
            End If
        End If

        Dim Path As String = DialoadFunction.GetRtfSavePath()
        ' An empty path means no file was chosen, so nothing is written.
        If Path = "" Then : Exit Sub : End If
        Dim srf As New RtfSaver
        srf.AddLine(ChapterNumberTextBox.Text & " " & ChapterTitleTextBox.Text, RtfFormat.GroupTitel)
        For Each i In ChapterTextBox.Text.Split({Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
            srf.AddLine("    " & Trim(i), RtfFormat.Text)
        Next
        srf.Save(Path)
    End Sub
End Class
