Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class CreatProjectWindow
    Private _FullScreen As Boolean
    Private _ProjectFile As String

    ''' <summary>
    ''' Toggles borderless full screen. Setting the current value does nothing.
    ''' </summary>
    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            If Not _FullScreen = value Then
                If value Then
                    ' Leaving Maximized first makes the later Maximized assignment a real state
                    ' change, so the window re-lays out without its border.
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
        ' This runs after InitializeComponent so that it overrides WindowStyle and ResizeMode set
        ' in XAML.
        FullScreen = My.Settings.MainWindowFullScreen
        My.Application.SetFont(Me)
    End Sub

    ''' <summary>
    ''' Cancelling leaves T2 unchanged. A chosen folder is written to T2, which triggers T2's
    ''' existence check.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim MyFolderBrowserDialog As New System.Windows.Forms.FolderBrowserDialog
        With MyFolderBrowserDialog
            .Description = "选择项目文件及文件夹存储的位置！"   '对话框的描述信息
            .RootFolder = Environment.SpecialFolder.Desktop
            .ShowNewFolderButton = True '新建文件夹按钮
        End With
        '如果打开的是选择文件夹对话框
        Dim ReDialogResult As Forms.DialogResult = MyFolderBrowserDialog.ShowDialog()
        If ReDialogResult = Forms.DialogResult.OK Then
            T2.Text = MyFolderBrowserDialog.SelectedPath
        End If
    End Sub

    Friend ReadOnly Property ProjectFile As String
        Get
            Return _ProjectFile
        End Get
    End Property

    Private Sub TextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        ' T1 is a single folder name, so '.' and '|' are rejected along with the path and
        ' file-name invalid characters.
        Dim InvalidChars As IEnumerable(Of Char) = IO.Path.GetInvalidPathChars.Union(IO.Path.GetInvalidFileNameChars.AsEnumerable)
        InvalidChars = InvalidChars.Union(New Char() {"."c, "|"c})
        Dim s = T1.Text
        For Each InvalidChar In InvalidChars
            If s.Contains(InvalidChar) Then
                ' A zero-length animation turns the brush red at once. Passing Nothing later
                ' removes it and restores the styled colour.
                Dim RedAnimation As New ColorAnimation(Colors.Red, New Duration(TimeSpan.FromSeconds(0)))
                ' The cast or the animation can throw if the brush is not an animatable
                ' SolidColorBrush. Only the colour cue is lost; the button state is still set.
                Try
                    CType(T1.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
                    CType(T1.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
                Catch ex As Exception
                End Try
                ConfirmButton.IsEnabled = False
                Exit Sub
            End If
        Next
        Try
            CType(T1.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
            CType(T1.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
        Catch ex As Exception
        End Try
        ' A valid name enables the button only when the folder is valid too.
        ConfirmButton.IsEnabled = IO.Directory.Exists(T2.Text)
    End Sub

    Private Sub TextBox_TextChanged_2(sender As Object, e As TextChangedEventArgs)
        ' Directory.Exists returns False for empty or malformed text rather than throwing.
        If Not IO.Directory.Exists(T2.Text) Then
            Dim RedAnimation As New ColorAnimation(Colors.Red, New Duration(TimeSpan.FromSeconds(0)))
            Try
                CType(T2.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
                CType(T2.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, RedAnimation)
            Catch ex As Exception
            End Try
            ConfirmButton.IsEnabled = False
            Exit Sub
        End If
        Try
            CType(T2.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
            CType(T2.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
        Catch ex As Exception
        End Try
        ' A valid folder leaves the button to the name check, which enables it only for a valid name.
        TextBox_TextChanged_1(T1, Nothing)
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Dim FolderDirectory As String = T2.Text, Name As String = T1.Text
        ' An empty developer falls back to the machine name and an empty publisher to a fixed
        ' default. The description is passed as typed and may be empty.
        Dim Developer As String = If(Not T3.Text = "", T3.Text, My.Computer.Name)
        Dim Publisher As String = If(Not T4.Text = "", T4.Text, "YY小说")
        Dim Result = Project.CreatANewProject(FolderDirectory, Name, Developer, Publisher, T5.Text)
        ' An empty result means creation failed. Otherwise the path is exposed through
        ' ProjectFile, and setting DialogResult closes the modal dialog.
        If Not Result = "" Then
            _ProjectFile = Result
            DialogResult = True
        Else
            MsgBox("未能创建项目，失败原因可能是有重名文件或文件夹！")
        End If
    End Sub
End Class
