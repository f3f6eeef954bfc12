Imports System.ComponentModel

''' <summary>
''' The notes list (key "LN"): the N elements of the project's NotesIndex. A double click opens a
''' note's editor, and the button makes a new note.
''' </summary>
Public Class NotesIndexWindow
    Implements FileEdiWindow

#Region "文件编辑窗口"
    ''' <summary>
    ''' Edits go straight into the project's XElement, so there is nothing to save here.
    ''' </summary>
    Public Overloads Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        MyBase.Close()
        ' Returns True whatever SaveState is, because HasSaved is always True and Save does
        ' nothing.
        Return True
    End Function

    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            ' Window_Closing_1 passes this key to RemoveWindowFromCollection.
            Return "LN"
        End Get
    End Property

    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return "索引 - 笔记"
        End Get
    End Property

    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            ' Empty because the list has no file of its own; its data lives in the project.
            Return ""
        End Get
    End Property

    Public ReadOnly Property HasSaved As Boolean Implements FileEdiWindow.HasSaved
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsLoad As Boolean Implements FileEdiWindow.IsLoad
        Get
            Return IsLoaded
        End Get
    End Property

    Public Sub Save() Implements FileEdiWindow.Save

    End Sub

    ''' <summary>
    ''' Shows the window if it is not yet loaded, restores it from minimized (maximized or normal,
    ''' following the MainWindowFullScreen setting), then brings it to the front; any exception is
    ''' swallowed, so a failure leaves the window as it was.
    ''' </summary>
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Not IsLoad Then
                Show()
            End If
            If WindowState = Windows.WindowState.Minimized Then
                If My.Settings.MainWindowFullScreen Then
                    WindowState = Windows.WindowState.Maximized
                Else
                    WindowState = Windows.WindowState.Normal
                End If
            End If
            Activate()
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
        ' The list's items come from this source, and the double-click handler reads each selected
        ' item as an XElement.
        DataContext = My.Application.Project.NotesIndexXESources
        My.Application.SetFont(Me)
    End Sub

    Private Sub Window_Closing_1(sender As Object, e As CancelEventArgs)
        ' Removes this window from the project's collection under its "LN" key.
        My.Application.Project.RemoveWindowFromCollection(FileCode)
    End Sub

    Private Sub NotesListBox_MouseDoubleClick_1(sender As Object, e As MouseButtonEventArgs)
        ' SelectedItem is Nothing when nothing is selected; otherwise the note's ID attribute
        ' forms the editor key, so ID "3" opens "FN3".
        Dim n As XElement = NotesListBox.SelectedItem
        If Not IsNothing(n) Then
            My.Application.Project.OpenEditWindow("FN" & n.@ID).TryAct()
        End If
    End Sub

    Private Sub NewNoteButton_Click_1(sender As Object, e As RoutedEventArgs)
        ' Calls TryAct on the object that CreacNewNote returns, which shows it and brings it to
        ' the front.
        My.Application.Project.CreacNewNote().TryAct()
    End Sub
End Class
