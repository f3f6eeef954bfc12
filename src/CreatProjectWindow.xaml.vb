' Runs a dialog that collects a folder, a project name and optional details, then creates a new
' project from them. Editing the name runs a character check. Editing the location runs a
' folder-existence check and then reruns the name check, so a change to either field recomputes
' whether ConfirmButton is enabled. A rejected field is painted red by a zero-length color
' animation, and removing that animation restores its normal color. On confirm, a non-empty result
' from Project.CreatANewProject becomes ProjectFile and the dialog closes with DialogResult True.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class CreatProjectWindow
    Private _FullScreen As Boolean
    Private _ProjectFile As String

    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            ' Assigning the current value does nothing, so repeated assignments never reset
            ' WindowState or the window chrome.
            If Not _FullScreen = value Then
                If value Then
                    ' Minimizing first makes the Maximized assignment below a real state change,
                    ' so the window is maximized again after its chrome is removed.
                    If WindowState = WindowState.Maximized Then WindowState = WindowState.Minimized
                    WindowStyle = WindowStyle.None
                    ResizeMode = ResizeMode.NoResize
                    WindowState = WindowState.Maximized
                Else
                    WindowStyle = WindowStyle.SingleBorderWindow
                    ResizeMode = ResizeMode.CanResizeWithGrip
                    WindowState = WindowState.Normal
                End If
                _FullScreen = value
            End If
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' The assignment goes through the property so the chrome is applied. Because _FullScreen
        ' starts False, a False setting leaves the window as XAML defined it.
        FullScreen = My.Settings.MainWindowFullScreen
        My.Application.SetFont(Me)
    End Sub

    ''' <summary>
    ''' Cancelling leaves LocationTextBox unchanged. A chosen folder is written to
    ''' LocationTextBox, which triggers LocationTextBox's existence check.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim MyFolderBrowserDialog As New System.Windows.Forms.FolderBrowserDialog
        With MyFolderBrowserDialog
            .Description = "选择项目文件及文件夹存储的位置！"   '对话框的描述信息
            .RootFolder = Environment.SpecialFolder.Desktop
            .ShowNewFolderButton = True '新建文件夹按钮
        End With
        '如果打开的是选择文件夹对话框
        If MyFolderBrowserDialog.ShowDialog() = Forms.DialogResult.OK Then
            LocationTextBox.Text = MyFolderBrowserDialog.SelectedPath
        End If
    End Sub

    Friend ReadOnly Property ProjectFile As String
        Get
            Return _ProjectFile
        End Get
    End Property

    Private Sub TextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        ' ProjectNameTextBox is a single folder name, so '.' and '|' are rejected along with the
        ' path and file-name invalid characters.
        Dim InvalidChars As IEnumerable(Of Char) = IO.Path.GetInvalidPathChars.Union(IO.Path.GetInvalidFileNameChars.AsEnumerable)
        ' Union drops duplicates, so each rejected character is tested once.
        InvalidChars = InvalidChars.Union(New Char() {"."c, "|"c})
        Dim s = ProjectNameTextBox.Text
        For Each InvalidChar In InvalidChars
            If s.Contains(InvalidChar) Then
                ' A zero-duration animation holds Red at once and keeps it until the animation is
                ' removed.
                Dim RedAnimation As New ColorAnimation(Colors.Red, New Duration(TimeSpan.FromSeconds(0)))
                ' The cast or BeginAnimation can throw, for example when the brush is not a
                ' SolidColorBrush or is frozen. The exception is swallowed, so the button is still
                ' disabled even if the color does not change.
                Try
                    CType(ProjectNameTextBox.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
                    CType(ProjectNameTextBox.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
                Catch ex As Exception
                End Try
                ConfirmButton.IsEnabled = False
                Exit Sub
            End If
        Next
        Try
            ' Passing Nothing removes the red animation and shows the brush's base color again.
            CType(ProjectNameTextBox.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
            CType(ProjectNameTextBox.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
        Catch ex As Exception
        End Try
        ' A valid name enables the button only when the folder is valid too.
        ConfirmButton.IsEnabled = IO.Directory.Exists(LocationTextBox.Text)
    End Sub

    Private Sub TextBox_TextChanged_2(sender As Object, e As TextChangedEventArgs)
        If Not IO.Directory.Exists(LocationTextBox.Text) Then
            Dim RedAnimation As New ColorAnimation(Colors.Red, New Duration(TimeSpan.FromSeconds(0)))
            Try
                CType(LocationTextBox.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
                CType(LocationTextBox.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
            Catch ex As Exception
            End Try
            ConfirmButton.IsEnabled = False
            Exit Sub
        End If
        Try
            CType(LocationTextBox.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
            CType(LocationTextBox.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
        Catch ex As Exception
        End Try
        ' A valid folder leaves the button to the name check, which enables it only for a valid name.
        TextBox_TextChanged_1(ProjectNameTextBox, Nothing)
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Dim FolderDirectory As String = LocationTextBox.Text, projectName As String = ProjectNameTextBox.Text
        ' An empty developer falls back to the machine name, and an empty publisher falls back to
        ' a fixed default string. The description is passed as typed.
        Dim Developer As String = If(Not DeveloperTextBox.Text = "", DeveloperTextBox.Text, My.Computer.Name)
        Dim Publisher As String = If(Not PublisherTextBox.Text = "", PublisherTextBox.Text, "YY小说")
        Dim Result = Project.CreatANewProject(FolderDirectory, projectName, Developer, Publisher, DescriptionTextBox.Text)
        ' An empty string from CreatANewProject means creation failed.
        If Not Result = "" Then
            _ProjectFile = Result
            ' Setting DialogResult closes a window shown with ShowDialog. The caller then reads
            ' ProjectFile.
            DialogResult = True
        Else
            MsgBox("未能创建项目，失败原因可能是有重名文件或文件夹！")
        End If
    End Sub
End Class
