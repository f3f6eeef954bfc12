' Runs a settings dialog that loads the stored options into its controls, previews font and
' boldness on the window itself, and writes everything back when confirmed. The constructor fills
' the controls through ReloadSetting and FirstLoadFont, and the reset handler calls the same pair
' after writing defaults. Confirm is the reverse of ReloadSetting, and the confirm button follows
' it with My.Settings.Save. The background choice is packed into one Background string that
' ReloadSetting must be able to parse back. _ImageUseable carries the path check from the text box
' to Confirm. _LoadFont decides whether the font list still has to be built.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports Named

Partial Public Class SettingWindow
    Private _FullScreen As Boolean
    Private _ImageUseable, _LoadFont As Boolean
    ''' <summary>
    ''' Switching on puts the window into a borderless, non-resizable, maximized state; switching
    ''' off restores a bordered, resizable, normal window. Assigning the same value again does
    ''' nothing.
    ''' </summary>
    Friend Property FullScreen As Boolean
        Get
            Return Me._FullScreen
        End Get
        Set(value As Boolean)
            If Not Me._FullScreen = value Then
                ' The field is set before WindowState changes, so the StateChanged handler that
                ' those changes raise already sees the new value and does not set FullScreen
                ' again.
                Me._FullScreen = value
                If value Then
                    ' An already maximized window is first set back to Normal, so the later
                    ' Maximized assignment is a real state change that is laid out with the
                    ' borderless style.
                    If Me.WindowState = Windows.WindowState.Maximized Then
                        Me.WindowState = Windows.WindowState.Normal
                    End If
                    Me.WindowStyle = Windows.WindowStyle.None
                    Me.ResizeMode = Windows.ResizeMode.NoResize
                    Me.WindowState = Windows.WindowState.Maximized
                Else
                    Me.WindowStyle = Windows.WindowStyle.SingleBorderWindow
                    Me.ResizeMode = Windows.ResizeMode.CanResizeWithGrip
                    Me.WindowState = Windows.WindowState.Normal
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' When the user maximizes a bordered window while the MainWindowFullScreen setting is on, the
    ''' window goes full screen instead. A window that is already full screen is left alone.
    ''' </summary>
    Private Sub SettingWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        If Me.WindowState = Windows.WindowState.Maximized Then
            If (Not Me.FullScreen) And My.Settings.MainWindowFullScreen Then
                Me.FullScreen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Order matters: controls exist only after InitializeComponent, and the project's chapter
    ''' controls are filled only when a project is open. Otherwise they are disabled, which matches
    ''' Confirm skipping them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
        ' _FullScreen starts False, so a False setting leaves the window style set by the markup
        ' untouched.
        Me.FullScreen = My.Settings.MainWindowFullScreen

        ReloadSetting()
        If My.Application.Project.HaveOpened Then
            Me.AutoChapter.IsChecked = My.Application.Project.AutoChapter
            Me.VolumeChapter.IsChecked = My.Application.Project.VolumeChapter
            Me.ChapterFormate.SelectedIndex = CInt(My.Application.Project.ChapterNumberFormate)
        Else
            Me.AutoChapter.IsEnabled = False
            Me.VolumeChapter.IsEnabled = False
            Me.ChapterFormate.IsEnabled = False
        End If
        Me.FirstLoadFont()
    End Sub


    ''' <summary>
    ''' Writes the auto-save value into the numeric control again once the window has loaded;
    ''' ReloadSetting already did this during construction.
    ''' </summary>
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)

        Me.AutoSaveNumeric.Value = My.Settings.AutoSave

    End Sub
    Private Sub FirstLoadFont()
        ' The combo box starts with only the saved font. The full list is built the next time the
        ' drop-down opens, also after a reset has put the single font back.
        Me._LoadFont = False
        Dim fontList As New Collection(Of System.Windows.Media.FontFamily)
        Dim fontFamily As String = My.Settings.FontFamily
        Dim family As System.Windows.Media.FontFamily = Nothing
        ' Building the FontFamily from the saved name can throw. In that case the first system
        ' font that has a zh-cn family name is used, and failing that the first system font of
        ' all.
        Try
            family = New System.Windows.Media.FontFamily(fontFamily)
        Catch ex As Exception
            Dim systemFonts As ICollection(Of System.Windows.Media.FontFamily) = System.Windows.Media.Fonts.SystemFontFamilies
            For Each i As FontFamily In systemFonts
                For Each ii As KeyValuePair(Of System.Windows.Markup.XmlLanguage, String) In i.FamilyNames
                    If ii.Key.IetfLanguageTag = "zh-cn" Then
                        family = i
                        ' Exit For leaves only the inner loop over family names; the outer loop
                        ' ends on the check below.
                        Exit For
                    End If
                Next
                If Not IsNothing(family) Then
                    Exit For
                End If
            Next
            If IsNothing(family) Then
                family = systemFonts.First
            End If

        End Try
        fontList.Add(family)
        FontCombobox.DataContext = fontList
        FontCombobox.SelectedIndex = 0
        BoldToggleButton.IsChecked = My.Settings.Bold
    End Sub


    ''' <summary>
    ''' A path is accepted only if it is non-empty, names an existing file, and has one of three
    ''' extensions, compared in lower case, so "bg.PNG" passes. The result goes into _ImageUseable
    ''' for Confirm.
    ''' </summary>
    Private Sub textBox1_TextChanged_1(sender As Object, e As TextChangedEventArgs)
        Dim pathBox As TextBox = CType(sender, TextBox)
        Dim source As String = pathBox.Text
        Dim extensions() As String = {".jpg", ".png", ".bmp"}
        If Not source = "" AndAlso IO.File.Exists(source) AndAlso extensions.Contains(LCase(IO.Path.GetExtension(source))) Then
            Me._ImageUseable = True
            Try
                Dim brush As System.Windows.Media.SolidColorBrush = CType(pathBox.BorderBrush, System.Windows.Media.SolidColorBrush)
                ' Passing Nothing removes any running red animation, so both brushes return to
                ' their base colour.
                brush.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, Nothing)
                brush = CType(pathBox.Foreground, System.Windows.Media.SolidColorBrush)
                brush.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, Nothing)
            Catch ex As Exception

            End Try

        Else
            Me._ImageUseable = False
            Try
                ' A rejected path turns the border and text red over 0.2 seconds. The Try absorbs
                ' the error when either brush is not a SolidColorBrush or cannot be animated.
                Dim to_color As System.Windows.Media.Color = System.Windows.Media.Colors.Red
                Dim dut As System.Windows.Duration
                dut = New System.Windows.Duration(System.TimeSpan.FromSeconds(0.2))
                Dim redAnimation As New System.Windows.Media.Animation.ColorAnimation(to_color, dut)

                Dim brush As System.Windows.Media.SolidColorBrush = CType(pathBox.BorderBrush, System.Windows.Media.SolidColorBrush)
                brush.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, redAnimation)
                brush = CType(pathBox.Foreground, System.Windows.Media.SolidColorBrush)
                brush.BeginAnimation(System.Windows.Media.SolidColorBrush.ColorProperty, redAnimation)
            Catch ex As Exception

            End Try

        End If
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim opf As New OpenFileDialog
        opf.CheckFileExists = True
        opf.CheckPathExists = True
        opf.Filter = "图片文件|*.jpg;*.bmp;*.png"
        opf.Title = "选择背景"
        ' ShowDialog returns a nullable Boolean; comparing it with True treats both False and
        ' Nothing as a cancel.
        Dim b As Boolean? = opf.ShowDialog()
        If b = True Then
            Dim source As String = opf.FileName
            Dim extensions() As String = {".jpg", ".png", ".bmp"}
            If Not source = "" AndAlso IO.File.Exists(source) AndAlso extensions.Contains(LCase(IO.Path.GetExtension(source))) Then
                ' Setting the text raises the TextChanged handler, which sets _ImageUseable again.
                Me.textBox1.Text = source
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes to My.Settings only in memory; the confirm button saves afterwards.
    ''' </summary>
    Private Sub Confirm()
        '背景
        My.Settings.BackgroundStyle = CByte(BackgroundStyleSelected.SelectedIndex)
        My.Settings.TileStyle = CByte(TileStyleSelected.SelectedIndex)
        ' An image choice whose path failed the check does not stop here. It reaches the later
        ' tests and, if none of their buttons is checked, stores the empty string.
        If Me.RB_ImageBackground.IsChecked = True AndAlso Me._ImageUseable Then
            My.Settings.Background = Me.textBox1.Text
        ElseIf Me.RB_LinerBackground.IsChecked = True Then
            Dim cc As ColorConverter = New ColorConverter()
            ' Two invariant colour strings are joined with no separator. For example, "#FF000000"
            ' and "#FFFFFFFF" become the 18-character "#FF000000#FFFFFFFF" that ReloadSetting
            ' splits at index 9.
            My.Settings.Background = cc.ConvertToInvariantString(Me.col_LinerColorSelected1.SelectedColor) & cc.ConvertToInvariantString(Me.col_LinerColorSelected2.SelectedColor)
        ElseIf Me.RB_SolidColorBackground.IsChecked = True Then
            Dim cc As ColorConverter = New ColorConverter()
            My.Settings.Background = cc.ConvertToInvariantString(Me.col_SolidColorSelected.SelectedColor)
        Else
            My.Settings.Background = ""
        End If
        '标志
        My.Settings.ShowImg = Me.ShowFigureCheckBox.IsChecked
        '格言
        My.Settings.motto = String.Concat(Me.Motto1.Text, vbNewLine, Me.Motto2.Text, vbNewLine, Me.Motto3.Text)
        '自动保存
        My.Settings.AutoSave = Me.AutoSaveNumeric.Value
        '分支剧情
        My.Settings.ShowBranchStory = Me.ShowBranchStoryToggle.IsChecked
        '舍弃大纲
        My.Settings.ShowDisposeRecords = Me.ShowDisposeRecordsToggle.IsChecked
        '舍弃剧情
        My.Settings.ShowDisposeStory = Me.ShowDisposeStoryToggle.IsChecked
        '加粗
        My.Settings.Bold = Me.BoldToggleButton.IsChecked
        '字体
        Dim family As FontFamily = TryCast(FontCombobox.SelectedItem, FontFamily)
        ' If no font is selected, for example after the list was rebuilt without the saved font,
        ' the stored font name is kept.
        If Not IsNothing(family) Then
            My.Settings.FontFamily = family.Source
        End If
        ' The combo index is cast straight to PublishChapterFormate, so the order of the items
        ' must match the values of that enum.
        If My.Application.Project.HaveOpened Then
            '分卷
            My.Application.Project.VolumeChapter = Me.VolumeChapter.IsChecked
            '分章
            My.Application.Project.ChapterNumberFormate = CType(Me.ChapterFormate.SelectedIndex, PublishChapterFormate)
            '自动分章
            My.Application.Project.AutoChapter = Me.AutoChapter.IsChecked

        End If
    End Sub

    ''' <summary>
    ''' The reverse of Confirm: fills the controls from My.Settings. The Background string is read
    ''' as NormalUserBackgroundControl reads it. Font and the project's chapter options are filled
    ''' by the code that already sets them.
    ''' </summary>
    Private Sub ReloadSetting()
        '背景
        BackgroundStyleSelected.SelectedIndex = My.Settings.BackgroundStyle
        ' The Background string is tested in order: a single colour, then two concatenated colours
        ' with "#" at index 0 and 9, then an existing file path. Anything else selects the default
        ' background.
        TileStyleSelected.SelectedIndex = My.Settings.TileStyle
        Dim s As String = My.Settings.Background
        Dim cc As ColorConverter = New ColorConverter()
        If cc.IsValid(s) Then
            Me.RB_SolidColorBackground.IsChecked = True
            Me.col_SolidColorSelected.SelectedColor = cc.ConvertFromInvariantString(s)
        ElseIf s.Length = 18 AndAlso s(0) = "#" AndAlso s(9) = "#" AndAlso cc.IsValid(Strings.Left(s, 9)) AndAlso cc.IsValid(Strings.Right(s, 9)) Then
            Me.RB_LinerBackground.IsChecked = True
            Me.col_LinerColorSelected1.SelectedColor = cc.ConvertFromInvariantString(Strings.Left(s, 9))
            Me.col_LinerColorSelected2.SelectedColor = cc.ConvertFromInvariantString(Strings.Right(s, 9))
        ElseIf IO.File.Exists(s) Then
            Me.RB_ImageBackground.IsChecked = True
            Me.textBox1.Text = s
        Else
            Me.RB_DefaultBackground.IsChecked = True
        End If
        '标志
        Me.ShowFigureCheckBox.IsChecked = My.Settings.ShowImg
        '格言
        Dim Motto As New IO.StringReader(My.Settings.motto)
        ' Confirm joins three lines with newlines, and each ReadLine takes one of them back. The
        ' reset motto begins with a newline, so its first line is empty.
        Me.Motto1.Text = Motto.ReadLine
        Me.Motto2.Text = Motto.ReadLine
        Me.Motto3.Text = Motto.ReadLine
        '自动保存
        Me.AutoSaveNumeric.Value = My.Settings.AutoSave
        Me.ShowBranchStoryToggle.IsChecked = My.Settings.ShowBranchStory
        Me.ShowDisposeRecordsToggle.IsChecked = My.Settings.ShowDisposeRecords
        Me.ShowDisposeStoryToggle.IsChecked = My.Settings.ShowDisposeStory
    End Sub

    ''' <summary>
    ''' The defaults are written to My.Settings only if the confirmation call returns True. They
    ''' reach disk only through the Save in the confirm handler, and the project's chapter options
    ''' are not touched.
    ''' </summary>
    Private Sub ReSet()
        If DialoadFunction.MsgBox("确认重置Author设置吗？", True, False) Then
            '背景
            My.Settings.BackgroundStyle = 1
            My.Settings.TileStyle = 5
            My.Settings.Background = ""

            '标志
            My.Settings.ShowImg = True

            '格言
            My.Settings.motto = vbNewLine & "不积跬步无以至千里，不积小流无以成江海！" & vbNewLine & "——《荀子》"

            '自动保存
            My.Settings.AutoSave = 30

            '分支剧情
            My.Settings.ShowBranchStory = True

            '舍弃大纲
            My.Settings.ShowDisposeRecords = False

            '舍弃剧情
            My.Settings.ShowDisposeStory = False

            '加粗
            My.Settings.Bold = False

            '字体
            My.Settings.FontFamily = "Microsoft YaHei"

            Me.ReloadSetting()
            ' FirstLoadFont clears _LoadFont, so the next drop-down rebuilds the full list around
            ' the reset font.
            Me.FirstLoadFont()
        End If
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' DialogResult is set after Confirm has written the values, and assigning it closes a
        ' window shown as a dialog.
        Me.Confirm()
        Me.DialogResult = True
        My.Settings.Save()
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' Nothing is written here, but values already put into My.Settings by a reset stay in
        ' memory.
        Me.DialogResult = False
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        Me.ReSet()
    End Sub


    Private Sub ComboBox_DropDownOpened_1(sender As Object, e As EventArgs)
        Dim cbx As ComboBox = CType(sender, ComboBox)

        ' Runs once after each FirstLoadFont. It lists only fonts with a zh-cn family name, so the
        ' saved font may not be among them.
        If Not Me._LoadFont Then
            ' The selection is kept so the rebuilt list can select the same font again.
            Dim previousSelection As Object = cbx.SelectedItem
            Dim collect As ICollection(Of System.Windows.Media.FontFamily) = System.Windows.Media.Fonts.SystemFontFamilies
            Dim zhFonts As New Collection(Of System.Windows.Media.FontFamily)
            For Each i As FontFamily In collect
                For Each ii As KeyValuePair(Of System.Windows.Markup.XmlLanguage, String) In i.FamilyNames
                    If ii.Key.IetfLanguageTag = "zh-cn" Then
                        zhFonts.Add(i)
                        Exit For
                    End If
                Next
            Next
            cbx.DataContext = zhFonts
            cbx.SelectedItem = previousSelection
            Me._LoadFont = True
        End If
    End Sub

    ''' <summary>
    ''' Applies the chosen font to the whole window as a preview. The setting itself changes only in
    ''' Confirm.
    ''' </summary>
    Private Sub FontCombobox_SelectionChanged_1(sender As Object, e As SelectionChangedEventArgs)
        Dim family As FontFamily = CType(FontCombobox.SelectedItem, FontFamily)
        If Not IsNothing(family) Then
            Me.SetValue(Controls.Control.FontFamilyProperty, family)
        End If
    End Sub

    ''' <summary>
    ''' Bold previews on the window at once, just like the font choice.
    ''' </summary>
    Private Sub BoldToggleButton_Checked_1(sender As Object, e As RoutedEventArgs)
        Me.SetValue(Windows.Controls.Control.FontWeightProperty, FontWeights.Bold)
    End Sub

    Private Sub BoldToggleButton_Unchecked_1(sender As Object, e As RoutedEventArgs)
        Me.SetValue(Windows.Controls.Control.FontWeightProperty, FontWeights.Normal)
    End Sub
End Class
