' Lets the user set the project's cover icon, Cover.ico in the project directory, from one of
' three sources: a bundled file-type icon, a bundled default cover, or any .ico file. The radio
' buttons' Checked handlers and the path box's TextChanged handler keep the CoverImage preview in
' step with the current choice. Nothing is written to disk until the confirm handler copies the
' chosen file over Cover.ico and closes the dialog with DialogResult True. A custom path counts as
' valid only when the file exists and its extension is .ico, and this is tested again at each
' place the path is used.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Microsoft.Win32

Public Class IconSelector

    Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        Dim coverpath As String = Path.Combine(My.Application.Project.Directory, "Cover.ico")
        ' CustomIconRadio is checked while the text box is still empty, so
        ' CustomIconRadio_Checked_1 shows nothing. Setting the path afterwards fires TextChanged,
        ' which loads the preview.
        If File.Exists(coverpath) Then
            CustomIconRadio.IsChecked = True
            PathTextBox.Text = coverpath
        Else
            FileTypeIconRadio.IsChecked = True
        End If
        My.Application.SetFont(Me)
        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Confirm: for each option the source file must exist. Any old Cover.ico is deleted first,
    ''' because File.Copy without overwrite fails on an existing target. If no radio button is
    ''' checked, nothing is copied and the dialog still closes.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim coverpath As String = Path.Combine(My.Application.Project.Directory, "Cover.ico")
        Dim defalutpath As String
        Dim newpath As String
        If FileTypeIconRadio.IsChecked = True Then
            defalutpath = Path.Combine(My.Application.Info.DirectoryPath, "Resources", "manuico.ico")
            If Not File.Exists(defalutpath) Then
                MsgBox("软件文件丢失！")
                Exit Sub
            End If
            If File.Exists(coverpath) Then
                File.Delete(coverpath)
            End If
            File.Copy(defalutpath, coverpath)
        ElseIf DefaultCoverRadio.IsChecked = True Then
            defalutpath = Path.Combine(My.Application.Info.DirectoryPath, "Resources", "DefaultCover.ico")
            If Not File.Exists(defalutpath) Then
                MsgBox("软件文件丢失！")
                Exit Sub
            End If
            If File.Exists(coverpath) Then
                File.Delete(coverpath)
            End If
            File.Copy(defalutpath, coverpath)
        ElseIf CustomIconRadio.IsChecked = True Then
            newpath = PathTextBox.Text
            ' An invalid custom path copies nothing and keeps the dialog open.
            If File.Exists(newpath) AndAlso
               LCase(Path.GetExtension(newpath)) = ".ico" Then

                ' If the user picked Cover.ico itself, deleting it before the copy would leave no
                ' source file, so the dialog just closes.
                If newpath = coverpath Then
                    Me.DialogResult = True
                    Exit Sub
                End If
                If File.Exists(coverpath) Then
                    File.Delete(coverpath)
                End If
                File.Copy(newpath, coverpath)
            Else
                MsgBox("请选择有效的.ico文件！")
                Exit Sub
            End If
        End If
        Me.DialogResult = True
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' Cancel leaves Cover.ico untouched.
        Me.DialogResult = False
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' Browse only fills the path box. The TextChanged handler then checks the path and, while
        ' the custom option is checked, updates the preview.
        Dim openDialog As New OpenFileDialog
        openDialog.CheckFileExists = True
        openDialog.Filter = "图标文件|*.ico"
        openDialog.InitialDirectory = My.Application.Project.Directory
        openDialog.Multiselect = False
        Dim result = openDialog.ShowDialog
        If result = True Then
            PathTextBox.Text = openDialog.FileName
        End If


    End Sub

    Private Sub PathTextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        ' Typing while another option is selected must not replace that option's preview.
        If Not CustomIconRadio.IsChecked Then
            Exit Sub
        End If
        Dim box As TextBox = sender
        Dim newpath As String = box.Text

        If File.Exists(newpath) AndAlso
        LCase(Path.GetExtension(newpath)) = ".ico" Then
            ' Passing Nothing removes the red animation and restores the normal brushes. The
            ' cast or the animation throws if a brush is not an animatable SolidColorBrush; only
            ' the colour cue is lost then.
            Try
                CType(box.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
                CType(box.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, Nothing)
            Catch ex As Exception
            End Try
            SetImage(newpath)
        Else
            Dim c1 = Colors.Red
            ' A zero-length animation turns the border and text red at once and holds that colour
            ' until the path becomes valid and the animation is removed.
            Dim duration1 = New Duration(TimeSpan.FromSeconds(0.0))
            Dim ani1 = New ColorAnimation(c1, duration1)
            Try
                CType(box.BorderBrush, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, ani1)
                CType(box.Foreground, SolidColorBrush).BeginAnimation(SolidColorBrush.ColorProperty, ani1)
            Catch ex As Exception
            End Try
            ' Clearing the preview means an invalid path never leaves the previous icon on show.
            CoverImage.Source = Nothing
        End If
    End Sub

    Private Sub FileTypeIconRadio_Checked_1(sender As Object, e As RoutedEventArgs)
        Dim defalutpath As String = Path.Combine(My.Application.Info.DirectoryPath, "Resources", "manuico.ico")
        ' A missing bundled icon is reported as soon as its option is chosen, and the confirm
        ' handler checks for the file again before copying.
        If File.Exists(defalutpath) Then
            SetImage(defalutpath)
        Else
            MsgBox("软件文件丢失！")
            CoverImage.Source = Nothing
        End If
    End Sub

    Private Sub DefaultCoverRadio_Checked_1(sender As Object, e As RoutedEventArgs)
        Dim defalutpath As String = Path.Combine(My.Application.Info.DirectoryPath, "Resources", "DefaultCover.ico")
        If File.Exists(defalutpath) Then
            SetImage(defalutpath)
        Else
            MsgBox("软件文件丢失！")
            CoverImage.Source = Nothing
        End If
    End Sub

    Private Sub CustomIconRadio_Checked_1(sender As Object, e As RoutedEventArgs)
        Dim filepath As String = PathTextBox.Text
        If File.Exists(filepath) AndAlso
           LCase(Path.GetExtension(filepath)) = ".ico" Then
            SetImage(filepath)
        Else
            ' A missing or non-icon path shows no preview, as the path box does.
            CoverImage.Source = Nothing
        End If
    End Sub

    Private Sub SetImage(ByVal path As String)
        Dim bmp As New System.Windows.Media.Imaging.BitmapImage
        bmp.BeginInit()
        bmp.UriSource = New Uri(path)
        ' OnLoad reads the whole file during EndInit and then releases it, so the confirm handler
        ' can delete or overwrite Cover.ico while it is being previewed. IgnoreImageCache makes a
        ' rewritten file at the same path load afresh rather than from the cache.
        bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        bmp.CreateOptions = System.Windows.Media.Imaging.BitmapCreateOptions.IgnoreImageCache
        bmp.EndInit()
        CoverImage.Source = bmp
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        ' Opens the converter window modelessly, so the selector stays usable; nothing in this
        ' class receives the converter's output.
        Dim win = New ConvertIcon
        win.Show()
    End Sub
End Class
