' Keeps a most-recent-first list of up to ten opened projects in History.xml beside the
' application. Root loads the file fresh on every access, so each method edits its own copy and
' must Save it for the change to last. AddHistory replaces any entry with the same path and puts
' the new one on top; RemoveHistory drops the matching entry.
Imports System.IO
Imports System.Xml.Linq

Public Class History
    Private Shared ReadOnly Property HistoryPath As String
        Get
            Return Path.Combine(My.Application.Info.DirectoryPath, "History.xml")
        End Get
    End Property

    Public Shared ReadOnly Property Root() As XElement
        Get
            Dim ele As XElement
            Try
                ele = XElement.Load(HistoryPath)
            Catch ex As Exception
                ' A missing or unreadable file yields an empty root in the history namespace, so
                ' the next Save recreates the file.
                ele = <History xmlns="http://www.author.com/history"></History> '重建
            End Try
            Return ele
        End Get
    End Property
    Public Shared Function AddHistory(ByVal ProjectPath As String, ByVal Titel As String, ByVal Author As String, ByVal Detail As String)
        ' Drops the last five characters of the path to get the folder searched for Cover.* files,
        ' so ProjectPath must be at least five characters long or Left throws.
        Dim coverFiles As String() = IO.Directory.GetFiles(Microsoft.VisualBasic.Left(ProjectPath, ProjectPath.Length - 5), "Cover.*")
        Dim ImagePath As String = ""
        If coverFiles.Count > 0 Then
            ' Of several image covers, the last one GetFiles returns wins.
            For Each file As String In coverFiles
                Select Case LCase(IO.Path.GetExtension(file))
                    Case ".jpg", ".png", ".bmp"
                        ImagePath = file
                End Select
            Next
        End If
        Dim NsHistory As XNamespace = "http://www.author.com/history"
        Dim entry As XElement = New XElement(NsHistory + "H",
            New XElement(NsHistory + "Path", ProjectPath),
            New XElement(NsHistory + "Titel", Titel),
            New XElement(NsHistory + "Author", Author),
            New XElement(NsHistory + "Detail", Detail),
            New XElement(NsHistory + "Date", Now.ToString("yyyy-MM-dd HH:mm:ss")),
            New XElement(NsHistory + "Cover", ImagePath))
        Dim historyRoot As XElement = Root

        ' Removing the old entry first moves a reopened project to the top instead of listing it
        ' twice; the jump stops after the first match.
        For Each g In historyRoot.Descendants(XName.Get("Path", "http://www.author.com/history"))
            If g.Value = ProjectPath Then
                g.Parent.Remove() : GoTo 1
            End If
        Next
1:
        historyRoot.AddFirst(entry)

        ' At most one element is trimmed per call, so an eleventh entry pushes out the oldest, the
        ' last in the list.
        If historyRoot.Elements.Count > 10 Then historyRoot.Elements.Last.Remove()
        historyRoot.Save(HistoryPath)
        Return historyRoot

    End Function
    Public Shared Function RemoveHistory(ByVal ProjectPath As String) As XElement
        Dim historyRoot As XElement = Root
        ' Only the first match is removed, and the file is saved even when nothing matched.
        For Each g In historyRoot.Descendants(XName.Get("Path", "http://www.author.com/history"))
            If g.Value = ProjectPath Then
                g.Parent.Remove() : GoTo 1
            End If
        Next
1:
        historyRoot.Save(HistoryPath)
        Return historyRoot

    End Function
End Class
