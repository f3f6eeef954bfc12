' Hosts one Project for the whole program and reacts to its events. On startup it creates the
' project, opens the first existing file given on the command line and reports any failure, then
' sets up auto-save and the font. Opening a project notifies MainWindow and starts the timer;
' closing one stops the timer, closes auxiliary windows without saving and notifies MainWindow.
' Exit and the unhandled-exception handler both save an opened, unsaved project first. SetAuthor
' runs the settings dialog and then reapplies styles, fonts and auto-save to the running windows.
Imports System.Threading
Imports System.Timers
Imports System.Windows.Threading
Imports System.ComponentModel

Public Class Application
    ''' <summary>
    ''' Assigned only in Startup, so the handlers and members below that read Project rely on
    ''' Startup having run.
    ''' </summary>
    Private WithEvents _Project As Project
    Friend ReadOnly Property Project As Project
        Get
            Return _Project
        End Get
    End Property
    Private WithEvents Timer As System.Timers.Timer
    ''' <summary>
    ''' Records whether the setting enables auto-save, so ProjectOpened can start the timer only in
    ''' that case.
    ''' </summary>
    Private IsAutoSave As Boolean

    Private _FontFamily As Media.FontFamily
    Private _FontWeight As FontWeight

    ''' <summary>
    ''' Written only by the HaveDeadlyError setter, which can set it to True but never back to
    ''' False.
    ''' </summary>
    Private _HaveDeadlyError As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The Try swallows any failure from saving or the message box, so Shutdown is reached in every
    ''' case.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Try
            If Project.HaveOpened AndAlso Project.HaveSaved = False Then
                Project.CloseProject(SaveState.Save)
            End If
            DialoadFunction.MsgBox(e.Exception.Message, False, False)
        Catch ex As Exception

        End Try
        Shutdown()
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.[Exit]
        ' Saves an opened project with unsaved changes before persisting My.Settings.
        If Project.HaveOpened AndAlso Project.HaveSaved = False Then
            Project.CloseProject(SaveState.Save)
        End If
        My.Settings.Save()
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        _Project = New Project

        'Project Open
        Dim FileName As String = ""
        ' Only the first argument that names an existing file is used. With no such argument, no
        ' project is opened here.
        For Each item In e.Args
            If IO.File.Exists(item) Then
                FileName = item
                Exit For
            End If
        Next
        If FileName <> "" Then
            Dim Suffix As String = LCase(IO.Path.GetExtension(FileName))
            ' A message box shown here is the first window; closing it must not end the program
            ' before MainWindow opens.
            ShutdownMode = ShutdownMode.OnExplicitShutdown
            Select Case _Project.OpenAProject(FileName)
                Case OpenState.IndexError
                    DialoadFunction.MsgBox("索引文件错误！", False, False)
                Case OpenState.IsLock, OpenState.HaveOpenAnProject
                    DialoadFunction.MsgBox("您已经打开了这个项目！", False, False)
                Case OpenState.NotExistFilePathOrDir
                    ' Removes the last five characters, the length of ".manu", so "D:\book.manu"
                    ' is shown as "D:\book".
                    DialoadFunction.MsgBox("找不到Author项目文件夹：" & Left(FileName, FileName.Length - 5), False, False)
                Case OpenState.NotNeedFileEx
                    DialoadFunction.MsgBox("指定文件不是Auhtor的项目文件！", False, False)
                Case OpenState.NotProject
                    DialoadFunction.MsgBox("这不是Author的项目文件！", False, False)
                Case OpenState.NotProjectFile
                    DialoadFunction.MsgBox("Author项目文件的扩展名为"".manu""，您打开的是项目内容文件！", False, False)
                Case OpenState.Succeed
                    'nothing
                Case OpenState.NotProjectPath
                    DialoadFunction.MsgBox("项目文件夹不是Author的项目文件夹！", False, False)
                Case OpenState.OpenFalse
                    DialoadFunction.MsgBox("遇到不可预期的错误！", False, False)
                Case OpenState.ProjectFileError
                    DialoadFunction.MsgBox("项目文件损坏！", False, False)
                Case OpenState.VersionError
                    DialoadFunction.MsgBox("项目版本错误！", False, False)
            End Select
            ' Restores the normal close behaviour once any message box above has been dismissed.
            ShutdownMode = ShutdownMode.OnLastWindowClose
        End If
        'Auto Save
        SetAutoSave()

        'set font
        ReloadFont()
    End Sub

    ''' <summary>
    ''' Can be called repeatedly: the timer is created once, and later calls only change its
    ''' interval and running state.
    ''' </summary>
    Friend Sub SetAutoSave()
        If IsNothing(Timer) Then Timer = New System.Timers.Timer()
        Dim autoSaveMinutes = My.Settings.AutoSave
        If autoSaveMinutes > 0 Then
            ' The setting is in minutes; for example 5 gives 5 * 1000 * 60 = 300000 milliseconds.
            Timer.Interval = autoSaveMinutes * 1000 * 60
            IsAutoSave = True
            If Project.HaveOpened Then
                ' With no open project the timer stays stopped, and ProjectOpened starts it later.
                Timer.Start()
            Else
                Timer.Stop()
            End If
        Else
            ' A value of zero or below turns auto-save off and parks the timer at the largest
            ' interval.
            Timer.Interval = Integer.MaxValue
            IsAutoSave = False
            Timer.Stop()
        End If
        ' AutoReset keeps Elapsed firing at every interval while the timer runs, not just once.
        Timer.AutoReset = True
    End Sub
    ''' <summary>
    ''' Save and NoSave close the project in the matching way, and Cancel sets e.Cancel for the
    ''' raiser to act on; with no opened project the user is not asked and e is left unchanged.
    ''' </summary>
    Private Sub _Project_AskedUserToSave(sender As Object, e As CancelEventArgs) Handles _Project.AskedUserToSave
        If My.Application.Project.HaveOpened Then
            Select Case DialoadFunction.AskSave("Author项目")
                Case AskSaveResault.Save
                    My.Application.Project.CloseProject(SaveState.Save)
                Case AskSaveResault.NoSave
                    My.Application.Project.CloseProject(SaveState.NoSave)
                Case AskSaveResault.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub

    Private Sub _Project_ProjectClosed(sender As Object, e As EventArgs) Handles _Project.ProjectClosed
        ' Stops auto-save so Elapsed does not try to save a closed project.
        If Not IsNothing(Timer) Then Timer.Stop()
        For Each w In Windows
            ' Main, settings, message and combobox dialog windows stay open; every other window is
            ' closed.
            If Not TypeOf (w) Is MainWindow AndAlso Not TypeOf (w) Is SettingWindow AndAlso Not TypeOf (w) Is MyMessageBox AndAlso Not TypeOf (w) Is MyComboboxDiaload Then
                If TypeOf (w) Is FileEdiWindow Then
                    Try
                        ' Editors close without saving because the project is already closed; a
                        ' failing editor is ignored so the remaining windows still close.
                        CType(w, FileEdiWindow).Close(SaveState.NoSave)
                    Catch ex As Exception

                    End Try
                Else
                    CType(w, Window).Close()
                End If
            End If
        Next
        Dim mw = TryCast(My.Application.MainWindow, MainWindow)
        If Not IsNothing(mw) Then
            mw.WhenProjectClose()
        End If
    End Sub

    Private Sub _Project_ProjectClosing(sender As Object, e As EventArgs) Handles _Project.ProjectClosing

    End Sub

    ''' <summary>
    ''' If the stored family name makes the FontFamily constructor throw, _FontFamily becomes
    ''' Nothing and SetFont leaves each window's own family in place.
    ''' </summary>
    Private Sub ReloadFont()
        Dim fontName = My.Settings.FontFamily
        Dim family As Media.FontFamily = Nothing
        Try
            family = New Media.FontFamily(fontName)
        Catch ex As Exception

        End Try
        If Not IsNothing(family) Then
            _FontFamily = family
        Else
            _FontFamily = Nothing
        End If
        If My.Settings.Bold Then
            _FontWeight = FontWeights.Bold
        Else
            _FontWeight = FontWeights.Normal
        End If
    End Sub
    ''' <summary>
    ''' Applies the family read by ReloadFont, if any, and the weight to one window.
    ''' </summary>
    Friend Sub SetFont(w As Window)
        If Not IsNothing(_FontFamily) Then
            w.SetValue(Control.FontFamilyProperty, _FontFamily)
        End If
        w.SetValue(Control.FontWeightProperty, _FontWeight)
    End Sub

    Private Sub _Project_ProjectOpened(sender As Object, e As EventArgs) Handles _Project.ProjectOpened
        Dim w = CType(MainWindow, MainWindow)
        If Not IsNothing(w) Then
            w.WhenProjectOpen()
        End If
        ' Starts the timer only when SetAutoSave found auto-save enabled.
        If IsAutoSave Then Timer.Start()
    End Sub

    Private Sub _Project_ProjectOpening(sender As Object, e As EventArgs) Handles _Project.ProjectOpening
        'nothing
    End Sub

    Friend Sub SetAuthor()
        Dim s As New SettingWindow
        ' Reset writes the defaults into My.Settings at once. Saving first lets a cancelled or
        ' closed dialog reload what was there before it opened.
        My.Settings.Save()
        If Not s.ShowDialog().GetValueOrDefault() Then My.Settings.Reload()
        s.Close()

        ' Each shared style resource is told to rebuild from the possibly changed settings.
        CType(Me.FindResource("BackgroundStyle"), BackgroundStyle).StyleChanged()
        CType(Me.FindResource("MenuStyle"), MenuStyle).StyleChanged()
        CType(Me.FindResource("NormalControlStyle"), NormalControlStyle).StyleChanged()
        CType(Me.FindResource("NormalListStyle"), NormalListStyle).StyleChanged()
        CType(Me.FindResource("TileControlStyle"), TileControlStyle).StyleChanged()
        CType(Me.FindResource("TileListStyle"), TileListStyle).StyleChanged()
        CType(Me.FindResource("TileStyle"), TileStyle).StyleChanged()
        CType(Me.FindResource("TileTextBoxStyle"), TileTextBoxStyle).StyleChanged()
        ' Toggling gives this setting a new value on every call, so anything watching it sees a
        ' change even if no background option was edited.
        My.Settings.BackgroundSettingChangedTag = Not My.Settings.BackgroundSettingChangedTag

        ReloadFont()
        For Each w In My.Application.Windows()
            ' The settings window is skipped; every other open window gets the reloaded font.
            If Not TypeOf (w) Is SettingWindow Then
                SetFont(w)
            End If
        Next

        ' Applies the new auto-save interval; the timer runs again only if a project is open.
        SetAutoSave()
    End Sub

    Private Sub Timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Timer.Elapsed
        ' Elapsed runs on a thread-pool thread, and Save reads the editors' controls, so it runs
        ' through the dispatcher.
        Dispatcher.Invoke(
            Sub()
                ' Saves only when there are unsaved changes, so an idle project is not rewritten
                ' on every tick.
                If Not Project.HaveSaved Then
                    Project.Save()
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' 获得或设置是否发生致命错误
    ''' </summary>
    Friend Property HaveDeadlyError As Boolean
        Get
            Return _HaveDeadlyError
        End Get
        Set(value As Boolean)
            ' Assigning False does nothing; assigning True records the error and shuts the
            ' application down.
            If value Then
                _HaveDeadlyError = True
                Shutdown()
            End If
        End Set
    End Property

    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            ' Builds a new AssemblyInfo for the executing assembly each time the property is read.
            Return New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
