' Wraps the program's custom dialogs and a save-file dialog in blocking calls that return plain
' values. Each helper builds the window, shows it modally, reads the result and then closes it. A
' cancel maps to a fixed fallback: -1 for the combo chooser, False for the message box, and an
' empty string for the input box and the RTF path.
Imports System.IO
Imports Microsoft.Win32

Module DialoadFunction
    ''' <param name="prompt">提示信息</param>
    ''' <param name="defaultIndex">默认选择</param>
    ''' <param name="options">选项</param>
    Public Function ComboboxDiaload(ByVal prompt As String,
                                   ByVal defaultIndex As Integer,
                                   ByVal ParamArray options As String()) As Integer
        Dim win = New MyComboboxDiaload(prompt, defaultIndex, options)
        Dim result As Integer
        ' ShowDialog returns a nullable Boolean, and comparing it with True treats both False and
        ' Nothing as a cancel, which gives -1.
        If win.ShowDialog = True Then
            result = win.SelectedIndex
        Else
            result = -1
        End If
        win.Close()
        Return result
    End Function
    Public Function MsgBox(ByVal prompt As String, Optional showcancel As Boolean = False, Optional Yesno As Boolean = False) As Boolean
        Dim win = New MyMessageBox(prompt, showcancel, Yesno)
        Dim result As Boolean = win.ShowDialog
        win.Close()
        Return result
    End Function
    Public Function AskSave(ByVal FileName As String) As AskSaveResault
        Dim win = New AskSaveDiaload(FileName)
        win.ShowDialog()
        Dim result As AskSaveResault = win.AskSaveResault
        win.Close()
        Return result
    End Function

    Public Function InputBox(ByVal prompt As String, Optional ByVal defaultText As String = "", Optional ByVal MaxLenth As Integer = 100) As String
        Dim win = New MyInputBox(prompt, defaultText, MaxLenth)
        Dim result As Boolean? = win.ShowDialog
        Dim text As String
        ' If on a nullable Boolean takes this branch only for True. For False or Nothing the
        ' function returns an empty string, so callers cannot tell a cancel from an empty entry.
        If result Then
            text = win.InputText
        Else
            text = ""
        End If
        win.Close()
        Return text
    End Function
    Friend Function GetRtfSavePath() As String
        Dim dialog As New SaveFileDialog
        dialog.AddExtension = True
        dialog.DefaultExt = ".rtf"
        dialog.Filter = "文本文档|*.rtf"
        dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        dialog.Title = "请选择导出目录"
        dialog.CheckPathExists = True
        dialog.CheckFileExists = False
        Dim result = dialog.ShowDialog
        If result = True Then
            Dim p As String = dialog.FileName
            ' The extension is compared in lower case, so .RTF is accepted. Any other extension
            ' shows an error and returns an empty string, the same as a cancel.
            If LCase(Path.GetExtension(p)) = ".rtf" Then
                Return p
            Else
                MsgBox("系统错误")
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
End Module
