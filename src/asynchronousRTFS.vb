' Exports part of a novel project to an RTF file on a background thread. The constructor stores
' the export kind and source element; StartSave opens a temporary file, writes the RTF header and
' starts the worker, whose DoWork picks one of three writers by ExportType. On completion the
' document group is closed and the temporary file is either renamed to the target or deleted on
' error. The paragraph helpers share the LineEnd flag: AddLine writes a whole paragraph, NewLine
' opens one, AppenToLine extends it and EndLine closes it, and each call made in the wrong state
' is dropped.
Imports System.IO
Imports System.Xml.Linq
Imports System.ComponentModel

Public Class asynchronousRTFS
    Sub New(ByVal t As RTFType, ByVal x As XElement)
        ExportType = t
        Source = x
        BackgroundWorker1 = New BackgroundWorker
        BackgroundWorker1.WorkerReportsProgress = False
        BackgroundWorker1.WorkerSupportsCancellation = False
        ' True means no paragraph is open, so the first AddLine or NewLine is accepted.
        LineEnd = True
    End Sub
    Private ExportType As RTFType, Source As XElement
    Private WithEvents BackgroundWorker1 As BackgroundWorker
    Private Writer As StreamWriter, TargetPath As String, TempPath As String, LineEnd As Boolean
    Sub StartSave(ByVal p As String)
        ' The temporary file sits beside the target with only its extension changed, e.g.
        ' D:\out\book.rtf gives D:\out\book.authordat, so the final rename needs just the file
        ' name.
        TargetPath = p : TempPath = System.IO.Path.ChangeExtension(p, ".authordat")
        ' An existing target is removed first so the rename at completion does not meet a file of
        ' the same name.
        If File.Exists(TargetPath) Then File.Delete(TargetPath)
        ' GB2312 matches the code page 936 declared by \ansicpg936 in the header written next.
        Writer = New StreamWriter(TempPath, False, System.Text.Encoding.GetEncoding("GB2312"))
        ' This opens the outer RTF group, which stays open until the completion handler writes the
        ' closing brace.
        Writer.WriteLine("{\rtf1\ansi\ansicpg936\deff0\deflang1033\deflangfe2052{\fonttbl{\f0\fnil\fcharset134 \'cb\'ce\'cc\'e5;}}")
        Writer.Write("{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1")
        ' DoWork then writes through Writer on a worker thread, and the completion handler closes
        ' it, so nothing else may use Writer in between.
        BackgroundWorker1.RunWorkerAsync()
    End Sub
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' An ExportType matching no case writes nothing, leaving only the header and closing
        ' brace.
        Select Case ExportType
            Case RTFType.PublishChapter
                PublishChapterWrite()
            Case RTFType.StoryLine
                StoryLineWrite()
            Case RTFType.VolumeChapter
                VolumeChapterWrite()
        End Select

    End Sub
    ''' <summary>
    ''' Runs after DoWork ends, whether or not DoWork threw. The open paragraph and the document
    ''' group are closed either way. If DoWork threw, the truncated temporary file is deleted and
    ''' the error is shown, so no target file is made.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If Not LineEnd Then EndLine()
        Writer.Write("}")
        If e.Error IsNot Nothing Then
            Writer.Close() : File.Delete(TempPath)
            MsgBox("导出失败：" & e.Error.Message)
            Return
        End If
        ' Renaming within the temporary file's folder puts the result at the target path, since
        ' both share that folder.
        Writer.Close() : My.Computer.FileSystem.RenameFile(TempPath, System.IO.Path.GetFileName(TargetPath))
    End Sub
    ''' <summary>
    ''' Writes one complete paragraph and is dropped while a paragraph is open. Font sizes are in
    ''' RTF half-points: fs60 is 30 pt, fs48 24 pt, fs32 16 pt, fs24 12 pt; \qc centers and \b or
    ''' \b0 turns bold on or off. A format with no case gets no prefix and keeps the formatting
    ''' already in effect.
    ''' </summary>
    Private Sub AddLine(ByVal s As String, ByVal Format As RtfFormat)
        If Not LineEnd Then Exit Sub
        Dim F As String = ""
        Select Case Format
            Case RtfFormat.Titel
                F = "\pard\sl276\slmult1\qc\lang2052\b\f0\fs60 "
            Case RtfFormat.ScendTitel
                F = "\pard\sl276\slmult1\qc\lang2052\b\f0\fs48 "
            Case RtfFormat.GroupTitel
                F = "\pard\sl276\slmult1\b\fs48 "
            Case RtfFormat.text
                F = "\pard\b0\sl276\slmult1\fs24 "
            Case RtfFormat.CenterTitel
                F = "\pard\sl276\slmult1\b\fs32 "
            Case RtfFormat.bolid
                F = "\pard\b0\b\fs24 "
        End Select
        Writer.WriteLine(F & RtfSaver.EscapeText(s) & "\par") : LineEnd = True
    End Sub
    ''' <summary>
    ''' Opens a paragraph without \par so AppenToLine can extend it; the text format has no \pard
    ''' and so keeps the current paragraph settings.
    ''' </summary>
    Private Sub NewLine(ByVal s As String, ByVal Format As RtfFormat)
        If Not LineEnd Then Exit Sub
        Dim F As String = ""
        Select Case Format
            Case RtfFormat.Titel
                F = "\pard\sl276\slmult1\qc\lang2052\b\f0\fs60 "
            Case RtfFormat.ScendTitel
                F = "\pard\sl276\slmult1\qc\lang2052\b\f0\fs48 "
            Case RtfFormat.GroupTitel
                F = "\pard\sl276\slmult1\b\fs48 "
            Case RtfFormat.text
                F = "\b0\fs24 "
            Case RtfFormat.CenterTitel
                F = "\pard\sl276\slmult1\qc\b\fs32 "
        End Select
        Writer.Write(F & RtfSaver.EscapeText(s)) : LineEnd = False
    End Sub
    ''' <summary>
    ''' The default -1 leaves the size as it is; any other value inserts \fs with that number of
    ''' half-points, e.g. 32 gives 16 pt. Nothing is written unless a paragraph is open.
    ''' </summary>
    Private Sub AppenToLine(ByVal s As String, Optional ByVal fs As Integer = -1)
        If LineEnd Then Exit Sub
        If fs = -1 Then
            Writer.Write(RtfSaver.EscapeText(s))
        Else
            Writer.Write(" \fs" & fs & " " & RtfSaver.EscapeText(s))
        End If
    End Sub
    Private Sub EndLine()
        If LineEnd Then Exit Sub
        Writer.WriteLine("\par") : LineEnd = True
    End Sub
    ''' <summary>
    ''' Closes any open paragraph first, because AddLine drops its text while one is open.
    ''' </summary>
    Private Sub WriteAllText(ByVal s As String)
        If Not LineEnd Then EndLine()
        ' Splitting on both CR and LF with empty entries removed turns "a" CR LF CR LF "b" into
        ' two paragraphs, so blank lines vanish; each piece is trimmed and indented four spaces.
        For Each s1 As String In s.Split({Chr(10), Chr(13)}, StringSplitOptions.RemoveEmptyEntries)
            AddLine("    " & Trim(s1), RtfFormat.text)
        Next
    End Sub
    Private Sub PublishChapterWrite()
        ' Any other root name writes just an error title line.
        If Source.Name = publish_Namespace.GetName("Publish") Then
            Dim NovelInfo As XElement = My.Application.Project.GetNovelInformationSources
            ' First throws when the novel information lacks the element, which ends DoWork and
            ' reaches the completion handler as e.Error.
            AddLine(NovelInfo.Elements(Project_Namespace + "Tag").First.Value, RtfFormat.ScendTitel)
            AddLine(NovelInfo.Elements(Project_Namespace + "Titel").First.Value, RtfFormat.Titel)
            ' RSet pads the author on the left to 26 characters and keeps only the leftmost 26 of
            ' a longer name.
            AddLine(RSet(NovelInfo.Elements(Project_Namespace + "Author").First.Value, 26), RtfFormat.GroupTitel)
            AddLine(NovelInfo.Elements(Project_Namespace + "Detail").First.Value, RtfFormat.text)
            For Each e As XElement In Source.Elements(publish_Namespace + "Volume")
                AddLine(e.@Name.ToString, RtfFormat.CenterTitel)
                OneVolumeWrite(e)
                ' An empty centered paragraph separates each volume from the next.
                AddLine("", RtfFormat.CenterTitel)
            Next
        Else
            AddLine("系统错误", RtfFormat.Titel)
        End If

    End Sub
    Private Sub OneVolumeWrite(ByVal xe As XElement)
        ' AutoChapter is read once per volume and applies to all its chapters.
        Dim AC As Boolean = My.Application.Project.AutoChapter
        For Each e As XElement In xe.Elements
            ' Each chapter heading is built as an open paragraph: an empty start, an optional
            ' converted number, the title, then EndLine.
            NewLine("", RtfFormat.GroupTitel)
            If AC Then
                AppenToLine(" " & ChapterIntegerToStringConversion.Converting(e.@Nu))
            End If
            AppenToLine(e.@Titel.ToString)
            EndLine()
            Dim chapterFile = My.Application.Project.PublishPath(CInt(e.@id))
            ' A chapter whose file is missing keeps its heading but gets no body text.
            If IO.File.Exists(chapterFile) Then
                WriteAllText(IO.File.ReadAllText(chapterFile))
            End If
        Next
    End Sub
    Private Sub StoryLineWrite()
        If Source.Name = StoryIndex_Namespace.GetName("StoryIndex") Then
            Dim NovelInfo As XElement = My.Application.Project.GetNovelInformationSources
            AddLine(NovelInfo.Elements(Project_Namespace + "Tag").First.Value, RtfFormat.ScendTitel)
            AddLine(NovelInfo.Elements(Project_Namespace + "Titel").First.Value, RtfFormat.CenterTitel)

            AddLine("大纲", RtfFormat.Titel)
            AddLine("", RtfFormat.Titel)
            ' Children of the index are taken as volumes and their children as stories, named by n
            ' and located by the number in i.
            For Each e As XElement In Source.Elements
                AddLine("卷 " & e.@n.ToString, RtfFormat.CenterTitel)
                For Each e1 In e.Elements
                    AddLine(e1.@n, RtfFormat.GroupTitel)
                    Dim pth As String = System.IO.Path.Combine(My.Application.Project.StoryDir(CInt(e1.@i), False), "info.manux")
                    If File.Exists(pth) Then
                        Dim ele As XElement = XElement.Load(pth)
                        ' Detail and MainLine must both exist in the story file, or First throws
                        ' and the export fails through e.Error.
                        WriteAllText(ele.Elements(Story_Namespace + "Detail").First.Value)
                        Dim t As String = ele.Elements(Story_Namespace + "MainLine").First.Value
                        ' The main line heading and text appear only when MainLine has content.
                        If t <> "" Then
                            AddLine("    主线：", RtfFormat.Bolid)
                            WriteAllText(t)
                        End If
                    End If
                Next
            Next

        Else
            AddLine("系统错误", RtfFormat.Titel)
        End If
    End Sub
    Private Sub VolumeChapterWrite()
        ' Accepts a single Volume element and writes its chapters with the same loop the full
        ' publish export uses.
        If Source.Name = publish_Namespace.GetName("Volume") Then
            Dim NovelInfo As XElement = My.Application.Project.GetNovelInformationSources
            AddLine(NovelInfo.Elements(Project_Namespace + "Tag").First.Value, RtfFormat.ScendTitel)
            AddLine(NovelInfo.Elements(Project_Namespace + "Titel").First.Value, RtfFormat.CenterTitel)

            AddLine(Source.@Name & " 卷", RtfFormat.Titel)
            AddLine("", RtfFormat.Titel)
            OneVolumeWrite(Source)
        Else
            AddLine("系统错误", RtfFormat.Titel)
        End If
    End Sub
End Class
