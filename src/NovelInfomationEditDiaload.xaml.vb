' Provides a dialog for editing the open project's novel metadata (title, author, tag and detail)
' and its cover image. The constructor copies four child values of the project's info XElement
' into text boxes and loads the current cover. Confirm writes the text back into that same element
' and copies a newly chosen cover into the project directory. In full-screen mode, closing fades
' MainGrid out and a one-shot 500 ms timer then sets DialogResult through the stored
' ExitSetResoult delegate; otherwise DialogResult is set at once.
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Xml.Linq
Imports Microsoft.Win32

Public Class NovelInfomationEditDiaload
    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(ByVal value As Boolean)
            ' The early exit means the window is only restyled on a real change; since _FullScreen
            ' starts False, setting False from the constructor does nothing.
            If _FullScreen = value Then Exit Property
            If value Then
                ' A window that is already maximized is minimized first, so the switch back to
                ' Maximized below is applied again under the borderless style.
                If WindowState = WindowState.Maximized Then WindowState = WindowState.Minimized
                WindowStyle = WindowStyle.None
                WindowState = WindowState.Maximized
                ' Fades the whole window in from transparent over half a second.
                Dim fadeIn As New Animation.DoubleAnimation(0, 1, New Duration(TimeSpan.FromSeconds(0.5)))
                BeginAnimation(OpacityProperty, fadeIn)
            Else
                WindowStyle = WindowStyle.SingleBorderWindow
                WindowState = WindowState.Normal
            End If
            _FullScreen = value
        End Set
    End Property


    Private _FullScreen As Boolean

    Private Sub TitleTextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)

        ' The rejected set is the union of invalid path characters, invalid file-name characters,
        ' '.' and '|'. For example, "My.Novel" contains '.', so the text turns red and Confirm is
        ' disabled.
        Dim invalidChars = IO.Path.GetInvalidPathChars().Union(IO.Path.GetInvalidFileNameChars.AsEnumerable).Union({"."c, "|"c})
        Dim inputstring = TitleTextBox.Text
        For Each ch In invalidChars
            If inputstring.Contains(ch) Then
                Dim redAnimation As New Animation.ColorAnimation(Colors.Red, New Duration(TimeSpan.FromSeconds(0)))
                ' Any failure to cast or animate the brushes is ignored, so the Confirm button is
                ' still toggled.
                Try
                    DirectCast(TitleTextBox.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, redAnimation)
                    DirectCast(TitleTextBox.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, redAnimation)
                Catch ex As Exception

                End Try
                ConfirmButton.IsEnabled = False
                Return
            End If
        Next
        Try
            ' Passing Nothing removes the red animation, which returns both brushes to their own
            ' colours.
            DirectCast(TitleTextBox.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
            DirectCast(TitleTextBox.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
        Catch ex As Exception
        End Try
        ConfirmButton.IsEnabled = True

    End Sub

    ''' <summary>
    ''' AutoReset is False, so Elapsed fires once. It runs off the UI thread, which is why ExitTrue
    ''' and ExitFalse go through Dispatcher.Invoke.
    ''' </summary>
    Private WithEvents timer As Timers.Timer

    Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        With My.Application.Project
            ' The dialog requires an opened project and throws otherwise.
            If Not .HaveOpened Then Throw New Exception
            timer = New Timers.Timer
            timer.Interval = 500
            timer.AutoReset = False
            novelInfo = .GetNovelInformationSources
            TitleTextBox.Text = novelInfo.Elements(XName.Get("Titel", "http://www.author.com/project")).First.Value
            AuthorTextBox.Text = novelInfo.Elements(XName.Get("Author", "http://www.author.com/project")).First.Value
            TagTextBox.Text = novelInfo.Elements(XName.Get("Tag", "http://www.author.com/project")).First.Value
            DetailTextBox.Text = novelInfo.Elements(XName.Get("Detail", "http://www.author.com/project")).First.Value
            FullScreen = My.Settings.MainWindowFullScreen
            CoverPath = My.Application.Project.GetCoverPath
            loadcoverimage(CoverPath)
            ' While ChosenCoverPath equals CoverPath, no new cover has been chosen.
            ChosenCoverPath = CoverPath
            My.Application.SetFont(Me)
        End With
    End Sub
    Dim CoverPath As String
    Dim ChosenCoverPath As String
    Dim novelInfo As XElement


    Private Sub CancelButton_Click_1(sender As Object, e As RoutedEventArgs)
        ' In full screen, the result is deferred until the 500 ms timer fires, which gives the
        ' fade-out time to finish.
        If FullScreen Then
            ExitSetResoult = AddressOf ExitFalse
            ExitAnimition()
            timer.Start()
        Else
            DialogResult = False
        End If
    End Sub
    Private Sub ConfirmButton_Click_1(sender As Object, e As RoutedEventArgs)
        ' These assignments change the shared project element in place rather than a copy made by
        ' this dialog.
        novelInfo.Elements(XName.Get("Titel", "http://www.author.com/project")).First.Value = TitleTextBox.Text
        novelInfo.Elements(XName.Get("Author", "http://www.author.com/project")).First.Value = AuthorTextBox.Text
        novelInfo.Elements(XName.Get("Tag", "http://www.author.com/project")).First.Value = TagTextBox.Text
        novelInfo.Elements(XName.Get("Detail", "http://www.author.com/project")).First.Value = DetailTextBox.Text
        If ChosenCoverPath <> CoverPath Then
            ' The project's current cover path is read again before the old file is deleted, and
            ' the copy is skipped if it already equals the choice.
            CoverPath = My.Application.Project.GetCoverPath
            If ChosenCoverPath <> CoverPath Then
                Dim ext = LCase(IO.Path.GetExtension(ChosenCoverPath))
                If ext = ".jpg" Or ext = ".png" Or ext = ".bmp" Then
                    IO.File.Delete(CoverPath)
                    ' The new name keeps only the lowercased extension. For example, choosing
                    ' "art.PNG" produces Cover.png in the project directory.
                    IO.File.Copy(ChosenCoverPath, IO.Path.Combine(My.Application.Project.Directory, "Cover" & ext))
                End If
            End If
        End If
        If FullScreen Then
            ExitSetResoult = AddressOf ExitTrue
            ExitAnimition()
            timer.Start()
        Else
            DialogResult = True
        End If
    End Sub
    Private Sub ExitAnimition()
        Dim animation As New Animation.DoubleAnimation(1, 0, New Duration(TimeSpan.FromSeconds(0.5)))
        MainGrid.BeginAnimation(OpacityProperty, animation)
    End Sub
    Private Sub ExitTrue()
        Dispatcher.Invoke(
            Sub()
                DialogResult = True
            End Sub)
    End Sub
    Private Sub ExitFalse()
        Dispatcher.Invoke(
            Sub()
                DialogResult = False
            End Sub)
    End Sub

    Private Sub timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles timer.Elapsed
        ' If no result delegate was stored, the dialog closes as cancelled.
        If Not IsNothing(ExitSetResoult) Then ExitSetResoult.Invoke() Else ExitFalse()
    End Sub

    Dim ExitSetResoult As Action

    Private Sub loadcoverimage(path As String)
        Dim bi As New Imaging.BitmapImage()
        bi.BeginInit()
        bi.UriSource = New Uri(path)
        ' OnLoad reads the pixels during EndInit and IgnoreImageCache forces a fresh read. As a
        ' result, the file is not held open and can later be replaced, and reloading the same path
        ' shows its new content.
        bi.CacheOption = Imaging.BitmapCacheOption.OnLoad
        bi.CreateOptions = Imaging.BitmapCreateOptions.IgnoreImageCache
        bi.EndInit()
        Cover.Source = bi
    End Sub

    Private opencoverdialod As OpenFileDialog

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        If IsNothing(opencoverdialod) Then
            ' The dialog is created on first use and reused after that.
            opencoverdialod = New OpenFileDialog With {.CheckFileExists = True, .Filter = "图像文件|*.jpg;*.png;*.bmp", .Title = "选择一个图像"}
        End If
        If opencoverdialod.ShowDialog = True Then
            Dim file = opencoverdialod.FileName
            If IO.File.Exists(file) Then
                Dim ext = LCase(IO.Path.GetExtension(file))
                ' The extension check repeats the filter's rule. Choosing the file that is already
                ' selected is also reported as an error.
                If Not (ext = ".jpg" Or ext = ".png" Or ext = ".bmp") OrElse file = ChosenCoverPath Then
                    DialoadFunction.MsgBox("选择的文件错误！", False, False)
                Else
                    ChosenCoverPath = file
                    loadcoverimage(file)
                End If
            End If
        End If

    End Sub
End Class
