' Edits one record in a WPF window. The constructor makes sure the record folder holds info.manux,
' property.manux and an image subfolder, writing placeholder files when they are missing, then
' loads both files into XElements that serve as the DataContext for the two editing panels.
' Text-change handlers clear the saved flag, and Save writes both elements back to the folder. The
' shared index element is kept in step in both directions: the name box and disposal toggle write
' its n and d attributes, and its Changed event refreshes the title and toggle. Close(SaveState)
' must store the save choice before the base Close raises Closing, which reads it to decide
' whether to prompt, save or discard.
Imports System.Linq
Imports System.Xml.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class RecordEdit
	Inherits Window
	Implements FileEdiWindow


	Dim _FullScreen As Boolean
	Friend Property FullScreen As Boolean
		Get
			Return _FullScreen
		End Get
		Set(value As Boolean)
			If _FullScreen = value Then
				Return
			End If
			' Set before WindowState changes, so the StateChanged handler that this raises sees the
			' new value and does not enter the setter again.
			_FullScreen = value
			If value = True Then
				' Leaving Maximized first makes the Maximized assignment below a real state
				' change, so it takes effect after the border is removed.
				If WindowState = Windows.WindowState.Maximized Then
					WindowState = Windows.WindowState.Minimized
				End If
				WindowStyle = Windows.WindowStyle.None
				ResizeMode = Windows.ResizeMode.NoResize
				WindowState = Windows.WindowState.Maximized
			Else
				WindowStyle = Windows.WindowStyle.SingleBorderWindow
				ResizeMode = Windows.ResizeMode.CanResizeWithGrip
				WindowState = Windows.WindowState.Normal
			End If
		End Set
	End Property
	Private Sub RecordEdit_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
		' Maximizing by hand while the setting prefers full screen turns this into full screen, so
		' the window comes back borderless.
		If Me.WindowState = Windows.WindowState.Maximized AndAlso (Not FullScreen AndAlso My.Settings.MainWindowFullScreen) = True Then
			Me.FullScreen = True
		End If
	End Sub


	Dim InfoXES As XElement
	Dim PropertyXES As XElement
	''' <summary>
	''' Shared index entry with attributes i (id), n (name) and d ("t" or "f" disposal flag); its
	''' Changed event is handled by IndexXES_Changed.
	''' </summary>
	WithEvents IndexXES As XElement

	Sub New(index As XElement)

		' 此调用是设计器所必需的。
		InitializeComponent()

		' 在 InitializeComponent() 调用之后添加任何初始化。
		FullScreen = My.Settings.MainWindowFullScreen
		IndexXES = index
		Dim id As Integer = index.@i
		Dim path As String = My.Application.Project.RecordDir(id, True)
		If Not IO.Directory.Exists(path) Then
			IO.Directory.CreateDirectory(path)
		End If

		Dim file = IO.Path.Combine(path, "info.manux")
		' The xmlns attribute carries the same namespace as the elements, so LINQ to XML writes it
		' as the default namespace instead of a prefix. Title defaults to the archive word plus
		' the id, and Detail holds a note that the record was recreated.
		If Not IO.File.Exists(file) Then
			Dim infores As New XElement(XName.Get("Record", "http://www.author.com/record"))
			infores.Add(New XAttribute(XName.Get("xmlns"), "http://www.author.com/record"))

			infores.Add(New XElement(XName.Get("Titel", "http://www.author.com/record")) With {.Value = "档案" & id})

			infores.Add(New XElement(XName.Get("Images", "http://www.author.com/record")) With {.Value = ""})

			infores.Add(New XElement(XName.Get("Detail", "http://www.author.com/record")) With {.Value = "档案在打开过程中遇到不存在的错误，可能是因为您意外地删除了档案却没有保存项目，或者是您直接在文件资源管理器中删除了项目文件夹的内容。现在为您创建了新的档案。"})

			infores.Save(file)
		End If
		file = IO.Path.Combine(path, "property.manux")
		If Not IO.File.Exists(file) Then
			Dim proper As New XElement(XName.Get("Properties", "http://www.author.com/property"))
			proper.Add(New XAttribute(XName.Get("xmlns"), "http://www.author.com/property"))
			proper.Add(New XElement(XName.Get("P", "http://www.author.com/property"), New XAttribute(XName.Get("Name"), "错误说明")) With {.Value = "档案在打开过程中遇到不存在的错误，可能是因为您意外地删除了档案却没有保存项目，或者是您直接在文件资源管理器中删除了项目文件夹的内容。现在为您创建了新的档案文件。"})
			proper.Save(file)
		End If

		file = IO.Path.Combine(path, "image")
		If Not IO.Directory.Exists(file) Then
			IO.Directory.CreateDirectory(file)
		End If


		' Loads from disk even right after creating the files, so a new record and an existing one
		' follow the same path.
		InfoXES = XElement.Load(IO.Path.Combine(path, "info.manux"))

		PropertyXES = XElement.Load(IO.Path.Combine(path, "property.manux"))

		InfomationTile.DataContext = InfoXES

		PropertyEditBox.DataContext = PropertyXES

		DisposeToggleButton.IsChecked = IndexXES.@d.ToString = "t"

		_FilePath = path


		IDRun.Text = IndexXES.@i.ToString
		TitelTextBlock.Text = "档案 - " & IndexXES.@n.ToString
		RecordID = id

		My.Application.SetFont(Me)

	End Sub
	''' <summary>
	''' Filling the bound text boxes before Loaded can raise TextChanged, which clears the flag;
	''' resetting it here marks freshly loaded content as saved.
	''' </summary>
	Private Sub RecordEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		_HaveSaved = True
	End Sub

	''' <summary>
	''' Defaults to AskUser, so closing from the title bar or the keyboard still prompts when there
	''' are unsaved edits.
	''' </summary>
	Dim CurrentSaveState As SaveState = SaveState.AskUser
	Private _HaveSecceedCloseWindow As Boolean
	''' <summary>
	''' Returns True only if Closed ran. When Window_Closing cancels because the user chose Cancel,
	''' Closed never fires and the result stays False.
	''' </summary>
	Public Overloads Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
		If Not Me.HasSaved Then
			CurrentSaveState = SaveState
		Else
			CurrentSaveState = Author.SaveState.NoSave
		End If
		MyBase.Close()

		Return _HaveSecceedCloseWindow
	End Function

	Dim RecordID As Integer
	''' <summary>
	''' Key for this window in the project's window collection, e.g. record 12 gives "FR12";
	''' Window_Closing removes it by this key.
	''' </summary>
	Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
		Get
			Return "FR" & RecordID
		End Get
	End Property

	Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
		Get
			Return TitelTextBlock.Text
		End Get
	End Property

	Dim _FilePath As String
	Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
		Get
			Return _FilePath
		End Get
	End Property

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
		If Not IsNothing(InfoXES) And Not IsNothing(PropertyXES) Then
			' Moving focus off a text box fires its LostKeyboardFocus, which pushes pending text
			' into the XElement before it is written.
			Dim focusobj = Input.Keyboard.FocusedElement
			If TypeOf focusobj Is TextBox Then
				DirectCast(focusobj, TextBox).MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
			End If
			InfoXES.Save(IO.Path.Combine(FilePath, "info.manux"))
			PropertyXES.Save(IO.Path.Combine(FilePath, "property.manux"))
			_HaveSaved = True
		End If


	End Sub

	Public Sub TryAct() Implements FileEdiWindow.TryAct
		Try
			If IsLoad = False Then
				Me.Show()
			End If
			If Me.WindowState = Windows.WindowState.Minimized Then
				' Restoring to Maximized with the full-screen setting on lets the StateChanged
				' handler switch back to full screen.
				If My.Settings.MainWindowFullScreen Then
					Me.WindowState = Windows.WindowState.Maximized
				Else
					Me.WindowState = Windows.WindowState.Normal
				End If
			End If
			Me.Activate()
		Catch ex As Exception

		End Try
	End Sub
	Private Sub ToggleButton_Checked_1(sender As Object, e As RoutedEventArgs)
		' Skipped before Loaded, so the IsChecked assignment in the constructor does not write
		' back into the index. Only a "f" value is flipped, so any other value is left untouched.
		If IsLoad = True Then
			Dim index = IndexXES
			If index.@d.ToString = "f" Then
				index.@d = "t"
			End If
		End If
	End Sub
	Private Sub ToggleButton_Unchecked_1(sender As Object, e As RoutedEventArgs)
		If IsLoad = True Then
			Dim index = IndexXES
			If index.@d.ToString = "t" Then
				index.@d = "f"
			End If
		End If
	End Sub
	''' <summary>
	''' Raised for any change in the index entry, including the writes from the toggle and name box.
	''' The toggle is set only when it differs, so a change made by the toggle itself does not fire
	''' it again.
	''' </summary>
	Private Sub IndexXES_Changed(sender As Object, e As XObjectChangeEventArgs) Handles IndexXES.Changed
		Dim isdispose = IndexXES.@d.ToString = "t"

		If DisposeToggleButton.IsChecked <> isdispose Then
			DisposeToggleButton.IsChecked = isdispose
		End If
		TitelTextBlock.Text = "档案 - " & IndexXES.@n.ToString
	End Sub

	Private Sub TextBox_TextChanged_1(sender As Object, e As TextChangedEventArgs)
		_HaveSaved = False
		' Writing n raises IndexXES.Changed, so the window title follows the name as it is typed.
		IndexXES.@n = DirectCast(sender, TextBox).Text
	End Sub
	Private Sub TextBox1_TextChanged_1(sender As Object, e As TextChangedEventArgs)
		_HaveSaved = False
	End Sub
	Private Sub PropertyEditBox_TextBoxTextChanged(sender As Object, e As TextChangedEventArgs) Handles PropertyEditBox.TextBoxTextChanged
		_HaveSaved = False
	End Sub
	Dim _Ani_Double_50 As Timeline


	Dim _Ani_Double_0 As Timeline
	Dim _IsMenuShow
	''' <summary>
	''' Each animation has no From value, so it starts from the current height. Reversing mid-way
	''' continues smoothly, and each timeline is built once and reused.
	''' </summary>
	Private Property IsMenuShow As Boolean
		Get
			Return _IsMenuShow
		End Get
		Set(value As Boolean)
			_IsMenuShow = value
			If value = True Then
				If IsNothing(_Ani_Double_50) Then
					_Ani_Double_50 = New DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.5)))
				End If
				MainMenuBordr.BeginAnimation(FrameworkElement.HeightProperty, _Ani_Double_50)
			Else
				If IsNothing(_Ani_Double_0) Then
					_Ani_Double_0 = New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.5)))
				End If
				MainMenuBordr.BeginAnimation(FrameworkElement.HeightProperty, _Ani_Double_0)
			End If
		End Set
	End Property
	Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
		IsMenuShow = Not IsMenuShow
	End Sub
	Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
		Me.Save()
	End Sub
	Dim _Ani_Double_300 As Timeline

	''' <summary>
	''' Starts True because the tile is visible at start, so the first click animates its width to
	''' 0.
	''' </summary>
	Dim _IsRecordInfoShow = True
	Private Property IsRecordInfoShow As Boolean
		Get
			Return _IsRecordInfoShow
		End Get
		Set(value As Boolean)
			_IsRecordInfoShow = value
			If value = True Then
				If IsNothing(_Ani_Double_300) Then
					_Ani_Double_300 = New DoubleAnimation(300, New Duration(TimeSpan.FromSeconds(0.5)))
				End If
				InfomationTile.BeginAnimation(FrameworkElement.WidthProperty, _Ani_Double_300)
			Else
				If IsNothing(_Ani_Double_0) Then
					_Ani_Double_0 = New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.5)))
				End If
				InfomationTile.BeginAnimation(FrameworkElement.WidthProperty, _Ani_Double_0)
			End If
		End Set
	End Property
	Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
		IsRecordInfoShow = Not IsRecordInfoShow
	End Sub

	Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
		Me.FullScreen = Not Me.FullScreen
	End Sub
	Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
		My.Application.Project.OpenEditWindow("LL").TryAct()
	End Sub
	Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
		My.Application.MainWindow.Activate()
	End Sub

	Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
		Me.WindowState = Windows.WindowState.Minimized
	End Sub

	Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
		Me.Close(SaveState.AskUser)
	End Sub

	Private Sub MainMenuBordr_MouseLeave_1(sender As Object, e As Input.MouseEventArgs)
		IsMenuShow = False
	End Sub

	Private Sub MainMenuBordr_MouseEnter_1(sender As Object, e As Input.MouseEventArgs)
		IsMenuShow = True
	End Sub

	Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
		My.Application.Project.CreacNewNote().TryAct()
	End Sub

	Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
		_HaveSecceedCloseWindow = True
	End Sub
	''' <summary>
	''' An unsaved window with AskUser prompts the user. Cancel aborts the close and returns before
	''' the window is taken out of the collection. SaveState.Save saves without asking, and any
	''' other state closes and discards the edits.
	''' </summary>
	Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
		If _HaveSaved = False Then
			Select Case CurrentSaveState
				Case SaveState.AskUser
					Select Case DialoadFunction.AskSave(FileHeaderText)
						Case AskSaveResault.Save
							Save()
						Case AskSaveResault.Cancel
							e.Cancel = True
							Return
					End Select
				Case SaveState.Save
					Save()
			End Select
		End If
		My.Application.Project.RemoveWindowFromCollection(FileCode)
	End Sub

	Private Sub Textbox_KeyUp_1(sender As Object, e As KeyEventArgs)
		' F10 comes as a system key: e.Key is then Key.System and the key is in e.SystemKey.
		Dim pressedKey As Key = If(e.Key = Key.System, e.SystemKey, e.Key)
		' Only the left Ctrl is checked here. Ctrl with F1 to F10 stores the selected text in that
		' slot, while those keys without Ctrl insert the slot's text into the sender.
		If TypeOf sender Is TextBox AndAlso e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Then
			If e.Key = Key.S Then
				Save()
			ElseIf pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10 Then
				' F1 to F10 are consecutive Key values, so pressedKey - Key.F1 + 1 maps them onto
				' slots 1 to 10.
				My.Application.Project.SetQuickInputKey(CByte(pressedKey - Key.F1 + 1), DirectCast(sender, TextBox).SelectedText)
			End If
		Else
			If pressedKey >= Key.F1 AndAlso pressedKey <= Key.F10 Then
				My.Application.Project.InstrQuickInput(CByte(pressedKey - Key.F1 + 1), sender)
			End If
		End If
	End Sub

	Private Sub PropertyEditBox_KeyUp_1(sender As Object, e As KeyEventArgs)
		' Either Ctrl key works here, unlike in the text boxes.
		If e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) Or e.KeyboardDevice.IsKeyDown(Key.RightCtrl) Then
			If e.Key = Key.S Then
				Save()
			End If
		End If
	End Sub

	Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
		' Declining to save cancels the whole export, so an RTF is only ever written from saved
		' data.
		If HasSaved = False Then
			If DialoadFunction.MsgBox("是否保存档案？", True, True) Then
				Me.Save()
			Else
				Return
			End If
		End If
		Dim path = DialoadFunction.GetRtfSavePath()
		' An empty path ends the export with nothing written.
		If path = "" Then
			Return
		End If
		Dim saver As New RtfSaver
		' Output order is the project title heading, the record name, the Detail text, then each
		' property's Name as a group heading followed by its text.
		Dim pretitel = My.Application.Project.GetNovelInformationSources().Elements(Namespaces.Project_Namespace.GetName("Titel")).First.Value
		saver.AddLine(pretitel & "档案", RtfFormat.ScendTitel)
		saver.AddLine(IndexXES.@n.ToString, RtfFormat.Titel)
		WriteLinesString(saver, InfoXES.Elements(XName.Get("Detail", "http://www.author.com/record")).First.Value)
		If PropertyXES.HasElements Then
			saver.AddLine("相关描述", RtfFormat.ScendTitel)
			For Each item In PropertyXES.Elements
				saver.AddLine(item.@Name.ToString, RtfFormat.GroupTitel)
				WriteLinesString(saver, item.Value)
			Next
		End If


		saver.Save(path)
	End Sub
	Private Sub WriteLinesString(saver As RtfSaver, text As String)


		' Splitting on CR and LF separately turns "a\r\nb" into "a", "", "b"; RemoveEmptyEntries
		' then drops the empty piece, and it also drops blank lines the user typed.
		Dim lines = text.Split({ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)

		For Each item In lines

			' Each line is trimmed and then indented by four spaces, so "  a " becomes "    a".
			saver.AddLine("    " & Trim(item), RtfFormat.Text)

		Next

	End Sub

	Private Sub TextBox1_LostKeyboardFocus_1(sender As Object, e As KeyboardFocusChangedEventArgs)
		' Pushes the text into the bound XElement as soon as focus leaves, so Save and the export
		' see the latest edits.
		DirectCast(sender, TextBox).GetBindingExpression(TextBox.TextProperty).UpdateSource()

	End Sub
End Class
