Imports System.IO
Imports System.Text

Public Class RtfSaver
    Private CurrentText As String
    ''' <summary>
    ''' Appends one paragraph whose RTF control words come from Format. A backslash or brace in s
    ''' is escaped, so it shows as text. A Format not handled below gets no paragraph prefix.
    ''' </summary>
    Public Sub AddLine(s As String, Format As RtfFormat)
        Dim Line As String = ""
        Select Case Format
            Case RtfFormat.Titel
                Line = "\pard\sl276\slmult1\qc\lang2052\b\f0\fs60 "
            Case RtfFormat.ScendTitel
                Line = "\pard\sl276\slmult1\qc\lang2052\b\f0\fs44 "
            Case RtfFormat.GroupTitel
                Line = "\pard\sl276\slmult1\b\fs48 "
            Case RtfFormat.Text
                Line = "\pard\b0\sl276\slmult1\fs24 "
            Case RtfFormat.CenterTitel
                Line = "\pard\sl276\slmult1\b\fs32 "
            Case RtfFormat.Bolid
                Line = "\pard\b0\b\fs24 "
        End Select
        Line += EscapeText(s) & "\par" & vbCrLf
        CurrentText += Line
    End Sub
    ''' <summary>
    ''' Escapes the three characters that RTF reads as markup: "a\b{c}" becomes "a\\b\{c\}".
    ''' </summary>
    Friend Shared Function EscapeText(s As String) As String
        Return If(s, "").Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
    End Function
    Private ReadOnly Property CurrentRtf As String
        Get
            ' The header declares code page 936 and a GB font charset (134), which matches the
            ' GB2312 encoding used in Save.
            Dim Rtf As String = "{\rtf1\ansi\ansicpg936\deff0\deflang1033\deflangfe2052{\fonttbl{\f0\fnil\fcharset134 \'cb\'ce\'cc\'e5;}}" & vbCrLf
            Rtf &= "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1"
            Rtf &= CurrentText
            Rtf &= "}"
            Return Rtf
        End Get
    End Property
    Public Sub Save(path As String)
        Dim FileName As String = path
        ' The comparison is case-sensitive, so "a.RTF" becomes "a.rtf". A path with no extension
        ' gets ".rtf" added. An existing file is overwritten.
        If Not System.IO.Path.GetExtension(path) = ".rtf" Then FileName = System.IO.Path.ChangeExtension(path, ".rtf")
        File.WriteAllText(FileName, CurrentRtf, Encoding.GetEncoding("GB2312"))
    End Sub
End Class
