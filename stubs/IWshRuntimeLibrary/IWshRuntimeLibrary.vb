' Stand-in for the Windows Script Host COM library (IWshRuntimeLibrary), which needs COM and
' can't be had here: it finds special folders and writes a shell link (.lnk) file in the
' MS-SHLLINK format, pointing at a local path.
Imports System.IO
Imports System.Text

Public Class IWshShell_Class
    Public ReadOnly Property SpecialFolders As New IWshCollection

    Public Function CreateShortcut(PathLink As String) As Object
        Return New IWshShortcut With {.FullName = PathLink}
    End Function
End Class

Public Class IWshCollection
    ''' <summary>
    ''' The path of a special folder named as Environment.SpecialFolder names it, such as "Desktop".
    ''' </summary>
    Public Function Item(Index As Object) As Object
        Return Environment.GetFolderPath(CType([Enum].Parse(GetType(Environment.SpecialFolder), CStr(Index), True), Environment.SpecialFolder))
    End Function
End Class

Public Class IWshShortcut
    Public Property FullName As String
    Public Property Description As String = ""
    Public Property IconLocation As String = ""
    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""

    Public Sub Save()
        Using w As New BinaryWriter(File.Create(FullName))
            ' ShellLinkHeader: HasLinkInfo, HasName, HasWorkingDir, HasIconLocation, IsUnicode.
            w.Write(&H4C)
            w.Write(New Guid("00021401-0000-0000-C000-000000000046").ToByteArray())
            w.Write(&HD6)
            w.Write(0) : w.Write(0L) : w.Write(0L) : w.Write(0L)
            w.Write(0) : w.Write(0) : w.Write(1)
            w.Write(CShort(0)) : w.Write(CShort(0)) : w.Write(0) : w.Write(0)
            ' LinkInfo: a VolumeID of a fixed drive, then the target as LocalBasePath.
            Dim basePath As Byte() = Encoding.Default.GetBytes(TargetPath & vbNullChar)
            w.Write(&H1C + 17 + basePath.Length + 1)
            w.Write(&H1C) : w.Write(1) : w.Write(&H1C) : w.Write(&H1C + 17) : w.Write(0)
            w.Write(&H1C + 17 + basePath.Length)
            w.Write(17) : w.Write(3) : w.Write(0) : w.Write(&H10) : w.Write(CByte(0))
            w.Write(basePath)
            w.Write(CByte(0))
            For Each s As String In {Description, WorkingDirectory, IconLocation}
                w.Write(CShort(s.Length))
                w.Write(Encoding.Unicode.GetBytes(s))
            Next
            w.Write(0)
        End Using
    End Sub
End Class
