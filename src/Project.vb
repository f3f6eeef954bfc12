' Manages one open writing project. A project is a ".manu" XML file plus a sibling folder with the
' same name, which holds four index XML files and the Stories, Records, Notes and Publish
' subfolders. OpenAProject validates the project, loads all five XML trees into memory, locks
' History.dat and sets HaveOpened; most other members read or edit those trees and return early or
' empty when no project is open. Any change to a tree clears _havesave through its Changed
' handler, and Save writes the open windows, the four indexes, the last-open list and the project
' file back to disk. Edit windows are cached in a dictionary by a short string key and built on
' demand by NewWindowForKey, while the shared CreatANewProject writes a fresh skeleton in exactly
' the layout that ISProjectPath and OpenAProject accept.
Imports System.IO
Imports System.Xml.Linq
Imports System.Windows

Public Class Project

#Region "处理工程的各种状态"

    ''' <summary>
    ''' Root of the loaded .manu file. It is declared WithEvents so that XESources_Changed fires on
    ''' any edit inside it. It is set only by a successful open and set to Nothing again by
    ''' CloseProject or by a failed index load.
    ''' </summary>
    Private WithEvents XESources As XElement
    Public Event ProjectOpening(sender As Object, e As EventArgs)       '正在打开事件
    Public Event ProjectOpened(sender As Object, e As EventArgs)        '打开后事件
    ''' <summary>
    ''' A handler sets Cancel to True to stop CloseProject, which then returns False and leaves the
    ''' project open.
    ''' </summary>
    Public Event AskedUserToSave(sender As Object, e As System.ComponentModel.CancelEventArgs) '要求保存事件

    Public Event ProjectClosing(sender As Object, e As EventArgs)           '正在关闭事件
    Public Event ProjectClosed(sender As Object, e As EventArgs)            '关闭后事件

    ''' <summary>
    ''' Becomes True only after all five XML trees have loaded and the lock is held. Nearly every
    ''' member checks it before touching the trees.
    ''' </summary>
    Private _HaveOpened As Boolean
    Private _FilePath As String
    Private _Directory As String
    ''' <summary>
    ''' Handle to History.dat, opened with FileShare.None and held for the whole session. Because of
    ''' it, ISLockProject in another process reports the project as locked. It is disposed in
    ''' CloseProject and when an index file fails to load.
    ''' </summary>
    Private _Lock As FileStream

    ReadOnly Property HaveOpened As Boolean
        Get
            Return _HaveOpened
        End Get
    End Property
    ''' <summary>
    ''' Full path of the .manu file. Directory is that path without its ".manu" extension.
    ''' CloseProject sets both to "".
    ''' </summary>
    ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property
    ReadOnly Property Directory As String
        Get
            Return _Directory
        End Get
    End Property
#End Region
#Region " 处理工程打开关闭及创建 "
    ''' <summary>
    ''' Each check returns its own OpenState, and the first check that fails decides the result.
    ''' Cheap path checks come first, then the lock probe, then XML parsing, and only after that is
    ''' any state of this object changed.
    ''' </summary>
    Public Function OpenAProject(ByVal path As String) As OpenState
        ' The extension tests use LCase, so ".MANU" and ".Manux" are matched as well.
        If LCase(IO.Path.GetExtension(path)) = ".manux" Then
            Return OpenState.NotProjectFile            '此类文件不需要打开
        End If
        If Not LCase(IO.Path.GetExtension(path)) = ".manu" Then
            Return OpenState.NotNeedFileEx            '非项目文件
        End If
        ' Strips the five characters of ".manu" to get the project folder. Example:
        ' "C:\Books\Tale.manu" gives "C:\Books\Tale", which is the same pair CreatANewProject
        ' writes.
        Dim pp As String = Left(path, path.Length - 5)

        If Not (File.Exists(path) AndAlso IO.Directory.Exists(pp)) Then
            Return OpenState.NotExistFilePathOrDir        '如果项目文件或项目文件目录 不存在
        End If

        '检查是否符合项目要求
        If Not ISProjectPath(pp) Then
            Return OpenState.NotProjectPath        '不是项目文件夹
        End If
        ' The lock is probed before parsing, so a project held by another process reports IsLock
        ' rather than a parse result or a later OpenFalse.
        If ISLockProject(IO.Path.Combine(pp, "History.dat")) Then
            Return OpenState.IsLock        '项目被锁定
        End If
        Dim xe As XElement
        Try
            xe = XElement.Load(path)
        Catch ex As Exception
            Return OpenState.ProjectFileError     '项目文件异常
        End Try
        If Not (xe.Name.Namespace = Namespaces.Project_Namespace And xe.Name.LocalName = "Project") Then
            Return OpenState.NotProject      '不是项目文件
        End If
        ' If the AppVersion attribute is missing, the axis property yields Nothing, which is not
        ' equal to "1.0", so the result is VersionError as well.
        If Not xe.@AppVersion = "1.0" Then
            Return OpenState.VersionError        '版本不对
        End If
        '到此，这个XML文件有希望被打开
        If HaveOpened Then
            Return OpenState.HaveOpenAnProject  '已经有一个项目被打开了
        End If
        ' ProjectOpening is raised before the lock and index loads. If either of those fails, no
        ' ProjectOpened follows for that call.
        RaiseEvent ProjectOpening(Me, New EventArgs)
        Try
            ' OpenOrCreate creates History.dat if it is absent. FileShare.None then keeps every
            ' other open of the file failing until _Lock is disposed.
            _Lock = File.Open(IO.Path.Combine(pp, "History.dat"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            Return OpenState.OpenFalse        '此文件被占用，无法锁定
        End Try

        ' These fields must be set before the index loads below, because those loads build their
        ' paths from the Directory property, which reads _Directory.
        _FilePath = path
        _Directory = pp
        XESources = xe
        Try
            _StoryIndexXESources = XElement.Load(IO.Path.Combine(Directory, "StoryIndex.manux"))
            _RecordsIndexXESources = XElement.Load(IO.Path.Combine(Directory, "RecordsIndex.manux"))
            _PublishXESources = XElement.Load(IO.Path.Combine(Directory, "Publish.manux"))
            _NotesIndexXESources = XElement.Load(IO.Path.Combine(Directory, "NotesIndex.manux"))
        Catch ex As Exception
            _StoryIndexXESources = Nothing
            _RecordsIndexXESources = Nothing
            _PublishXESources = Nothing
            _NotesIndexXESources = Nothing
            XESources = Nothing
            _Lock.Dispose()
            Return OpenState.IndexError      '缺少和先锋文件
        End Try

        ' HaveOpened must be True before UpperHistory, which exits when no project is open.
        ' _havesave is set after ProjectOpened is raised, so edits that the event's handlers make
        ' still count as saved.
        _HaveOpened = True
        RaiseEvent ProjectOpened(Me, New EventArgs)
        _havesave = True
        UpperHistory()

        ' A fresh dictionary is created for each opened project. The windows of the previous
        ' project were closed by CloseProject.
        _EditPageCollection = New Dictionary(Of String, FileEdiWindow)

        Return OpenState.Succeed    '成功打开
    End Function
    ''' <summary>
    ''' SaveState.Save saves first, and AskUser leaves the decision to AskedUserToSave handlers. On
    ''' the AskUser path this method saves nothing itself, so the changes are kept only if a handler
    ''' calls Save. Any other value closes without saving.
    ''' </summary>
    Public Function CloseProject(ByVal save As SaveState) As Boolean
        If Not HaveOpened Then Return False                     '如果没有项目被打开
        Select Case save
            Case SaveState.Save

                Me.Save()
            Case SaveState.AskUser
                '这里需要对用户询问
                Dim askArgs As New System.ComponentModel.CancelEventArgs(False)
                RaiseEvent AskedUserToSave(Me, askArgs)
                If askArgs.Cancel Then
                    Return False             '用户取消了该操作
                End If
        End Select
        RaiseEvent ProjectClosing(Me, New EventArgs)
        ' The path fields, the project tree and the lock are cleared before the windows close. The
        ' four index trees are left in place until the next open replaces them, and HaveOpened
        ' stays True while the windows close, so the index properties still return their trees.
        _Directory = ""
        _FilePath = ""
        XESources = Nothing
        _Lock.Dispose()
        ' Passing NoSave means CloseAllOpenFile never shows its own prompt, and it never writes to
        ' the ByRef cancel argument.
        CloseAllOpenFile(SaveState.NoSave, Nothing)  '无论如何，关闭所有打开的文档
        _HaveOpened = False
        RaiseEvent ProjectClosed(Me, New EventArgs)
        Return True                                 '返回正常信息
    End Function
    '保存文档
    Sub Save()
        If Not HaveOpened Then Exit Sub
        SaveAllOpenFile()                                                   '首先，保存所有已打开的文件
        _StoryIndexXESources.Save(Path.Combine(Directory, "StoryIndex.manux"))
        _RecordsIndexXESources.Save(Path.Combine(Directory, "RecordsIndex.manux"))
        _PublishXESources.Save(Path.Combine(Directory, "Publish.manux"))
        _NotesIndexXESources.Save(Path.Combine(Directory, "NotesIndex.manux"))
        Me.UpperToLastOpen()                                                '升级上次打开的文档列表
        XESources.Save(Me.FilePath)
        _havesave = True                                                    '最后，更新项目文件
        Me.UpperHistory()                                                   '记录历史记录
    End Sub

    ''' <summary>
    ''' Passes the project path and the Titel, Author and Detail texts of the first Novel element to
    ''' History.AddHistory. The Tag element is not passed. The Value of an element sequence is the
    ''' text of its first element.
    ''' </summary>
    Private Sub UpperHistory()
        '记录历史记录
        If Not HaveOpened Then Exit Sub
        Dim xe As XElement = XESources.Elements(Namespaces.Project_Namespace.GetName("Novel")).First
        History.AddHistory(FilePath, xe.Elements(Namespaces.Project_Namespace.GetName("Titel")).Value, _
                           xe.Elements(Namespaces.Project_Namespace.GetName("Author")).Value, xe.Elements(Namespaces.Project_Namespace.GetName("Detail")).Value)
    End Sub
    ''' <summary>
    ''' First throws if the project file has no Novel element, and the call fails if no project is
    ''' open, because XESources is then Nothing.
    ''' </summary>
    Function GetNovelInformationSources() As XElement
        Return XESources.Elements(Namespaces.Project_Namespace.GetName("Novel")).First
    End Function
    ''' <summary>
    ''' Looks for Cover.jpg, then Cover.png, then Cover.bmp, and returns the first one found. If
    ''' none exists, the default cover is copied in as Cover.jpg, so a call with no cover present
    ''' always leaves a file behind and returns its path.
    ''' </summary>
    Function GetCoverPath() As String
        If System.IO.File.Exists(Path.Combine(Directory, "Cover.jpg")) Then Return Path.Combine(Directory, "Cover.jpg")
        If System.IO.File.Exists(Path.Combine(Directory, "Cover.png")) Then Return Path.Combine(Directory, "Cover.png")
        If System.IO.File.Exists(Path.Combine(Directory, "Cover.bmp")) Then Return Path.Combine(Directory, "Cover.bmp")
        System.IO.File.Copy(Author.DefaultResources.DefaultCover, System.IO.Path.Combine(Directory, "Cover.jpg"))
        Return Path.Combine(Directory, "Cover.jpg")
    End Function
#End Region
#Region "处理快捷输入字符串"

    '快捷字符串是一个项目文件的一部分
    '他可以被设置，但是他不可修改。一旦修改，他的值仅以值传递（值推拉？无所谓嘛）
    '通过这样得到他的值，即便设置后更改工程字符串仍然有效

    '这只是一个辅助方法及其配套
    Event QuickStringChanged(sender As Object, e As QuickInputChangedEventArgs)

    ''' <summary>
    ''' 设置快捷键的字符串
    ''' </summary>
    ''' <param name="id">1到10的整数，对应F1到F10 其他任何数被认为是错误的</param>
    ''' <param name="value">将键设置为的值</param>
    ''' <returns>如果由于项目未打开等，无法设置，则返回false。否则返回true</returns>
    Function SetQuickInputKey(id As Byte, value As String) As Boolean
        ' id is a Byte, so 0 and 11 to 255 are rejected here. Example: id 3 selects the element
        ' named "F3".
        If Not (id >= 1 And id <= 10) Then Return False
        Dim k As String = "F" & id
        Dim xe As XElement
        Try
            ' The Try catches a missing QuickInput element, where First throws, and a project that
            ' is not open, where XESources is Nothing. A missing Fn child instead gives Nothing
            ' and falls through to the False branch.
            xe = XESources.Elements(Namespaces.Project_Namespace.GetName("QuickInput")).First.Element(Namespaces.Project_Namespace.GetName(k))
        Catch ex As Exception
            Return False           '未知错误
        End Try
        If Not IsNothing(xe) Then
            xe.SetValue(value)
            ' The event carries the new value after the tree has been written, so handlers that
            ' read the key back see the same text.
            RaiseEvent QuickStringChanged(Me, New QuickInputChangedEventArgs(id, value))
            Return True                           '修改完成，顺利返回
        Else
            Return False                          '修改失败，不知名原因
        End If
    End Function
''' <summary>
''' 将快捷键字符串按照剪辑板机制插入文本框中指定的位置
''' </summary>
    Function InstrQuickInput(id As Byte, textbox As Controls.TextBox) As Boolean
        If Not (id >= 1 And id <= 10) Then Return False
        Dim k As String = "F" & id
        Dim xe As XElement
        Try
            xe = XESources.Elements(Namespaces.Project_Namespace.GetName("QuickInput")).First.Element(Namespaces.Project_Namespace.GetName(k))
        Catch ex As Exception
            Return False           '未知错误
        End Try
        If Not IsNothing(xe) Then                     '以下顺序不可改变
            Dim index As Integer = textbox.SelectionStart
            Dim keyText As String = xe.Value
            ' Only text survives the round trip. If the clipboard held no text, GetText gives ""
            ' and the clipboard is cleared afterwards, so any non-text content on it is not
            ' restored.
            Dim oldClipboard As String = My.Computer.Clipboard.GetText
            ' SetText refuses an empty string: an empty key inserts nothing, and a clipboard that
            ' held no text is left with none.
            If keyText = "" Then Return True
            My.Computer.Clipboard.SetText(keyText)
            textbox.Paste()
            '恢复剪辑板中原来的数据（只有第一个是原生数据，后面都是用户输入的）
            If oldClipboard = "" Then My.Computer.Clipboard.Clear() Else My.Computer.Clipboard.SetText(oldClipboard)
            Return True    '修改完成，顺利返回
        Else
            Return False   '修改失败，不知名原因
        End If
    End Function

    ''' <summary>
    ''' Uses the same lookup as SetQuickInputKey but has no range check. Any failure, or a key such
    ''' as 0 whose element does not exist, gives "" rather than an exception.
    ''' </summary>
    Friend Function GetInputKey(key As Byte) As String
        Dim s As String = "F" & key
        Dim xe As XElement
        Try
            xe = XESources.Elements(Namespaces.Project_Namespace.GetName("QuickInput")).First.Element(Namespaces.Project_Namespace.GetName(s))
        Catch ex As Exception
            Return ""           '未知错误
        End Try
        If Not IsNothing(xe) Then
            Return xe.Value
        Else
            Return ""
        End If
    End Function

#End Region
#Region "处理包装普通字符串"
#Region "ShowRecordsIndexID"

    ''' <summary>
    ''' The value is stored as element text and converted implicitly on read, so non-numeric text or
    ''' a missing element makes the getter throw. New projects start at "0".
    ''' </summary>
    Property ShowRecordsIndexID As Integer
        Get
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("RecordsIndexShowId")).First.Value
        End Get
        Set(value As Integer)
            XESources.Elements(Namespaces.Project_Namespace.GetName("RecordsIndexShowId")).First.SetValue(value)
        End Set
    End Property

#End Region
#Region "ShowStoryIndexID"

    ''' <summary>
    ''' Stored and converted the same way as ShowRecordsIndexID. New projects start at "0".
    ''' </summary>
    Property ShowStoryIndexID As Integer
        Get
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("StoryIndexShowId")).First.Value
        End Get
        Set(value As Integer)
            XESources.Elements(Namespaces.Project_Namespace.GetName("StoryIndexShowId")).First.SetValue(value)
        End Set
    End Property

#End Region
#Region "QDID"

    ''' <summary>
    ''' Stored as element text. New projects start at "-1", and a missing element makes both
    ''' accessors throw at First.
    ''' </summary>
    Property QDID As Integer
        Get
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("QDID")).First.Value
        End Get
        Set(value As Integer)
            XESources.Elements(Namespaces.Project_Namespace.GetName("QDID")).First.SetValue(value)
        End Set
    End Property

#End Region
#Region "VolumeChapter"

    ''' <summary>
    ''' The old value is read before writing. Chapters are renumbered when this changes while
    ''' AutoChapter is on.
    ''' </summary>
    Property VolumeChapter As Boolean
        Get
            ' CreatANewProject writes "True"/"False", while SetValue with a Boolean writes
            ' "true"/"false". CBool accepts both forms.
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("VolumeChapter")).First.Value
        End Get
        Set(value As Boolean)
            ' The old value is captured before the write, so renumbering runs only when the value
            ' really changes. AutoChapter is read from its own element after the write.
            Dim f As Boolean = VolumeChapter
            XESources.Elements(Namespaces.Project_Namespace.GetName("VolumeChapter")).First.SetValue(value)
            If f <> value AndAlso AutoChapter Then
                Me.ReChapterByOption()
            End If
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Turning this from False to True renumbers the chapters as VolumeChapter says.
    ''' </summary>
    Property AutoChapter As Boolean
        Get
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("AutoChapter")).First.Value
        End Get
        Set(value As Boolean)
            Dim f As Boolean = AutoChapter
            XESources.Elements(Namespaces.Project_Namespace.GetName("AutoChapter")).First.SetValue(value)
            ' Only a change from False to True renumbers. Turning AutoChapter off leaves the
            ' existing Nu attributes as they are.
            If Not f AndAlso value Then
                Me.ReChapterByOption()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written as the enum's integer text via CInt and read back by implicit conversion from that
    ''' text. New projects store "1".
    ''' </summary>
    Property ChapterNumberFormate As PublishChapterFormate
        Get
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("ChapterNumberFormate")).First.Value
        End Get
        Set(value As PublishChapterFormate)
            XESources.Elements(Namespaces.Project_Namespace.GetName("ChapterNumberFormate")).First.SetValue(CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' Each child of the Last element is an L element whose t attribute holds a window's header
    ''' text and whose content is that window's FileCode. UpperToLastOpen replaces the whole Last
    ''' element, so an enumerator taken before a Save keeps walking the old, detached element.
    ''' </summary>
    ReadOnly Property ProjectLastOpenFile As IEnumerator(Of XElement)
        Get
            Return XESources.Elements(Namespaces.Project_Namespace.GetName("Last")).First.Elements.GetEnumerator
        End Get
    End Property
    ''' <summary>
    ''' A new Last element is built and swapped in with ReplaceWith instead of clearing the old one.
    ''' Only windows that GetAllEditWindow reports as loaded are listed, in the dictionary's order;
    ''' with none loaded, Last ends up empty.
    ''' </summary>
    Private Sub UpperToLastOpen()
        '重置上次打开文档列表段落
        Dim xe As XElement = XESources.Elements(Namespaces.Project_Namespace.GetName("Last")).First
        Dim list As List(Of FileEdiWindow) = GetAllEditWindow()
        '新建段落
        Dim x As New XElement(Namespaces.Project_Namespace.GetName("Last"))
        For Each fil As FileEdiWindow In list
            x.Add(New XElement(Namespaces.Project_Namespace.GetName("L"), _
                               New XAttribute("t", fil.FileHeaderText), _
            fil.FileCode))
        Next
        '取代旧段落
        xe.ReplaceWith(x)

    End Sub
#Region "创建项目"
    '检查文件夹是否符合建立工程的条件
    Public Shared Function ISProjectPath(ByVal Path As String) As Boolean
        If Not IO.Directory.Exists(Path) Then Return False
        Dim FILES As String() = {"StoryIndex.manux", "Publish.manux", "RecordsIndex.manux", "NotesIndex.manux"}
        Dim f As Boolean = True
        For Each p As String In FILES
            f = f And IO.File.Exists(IO.Path.Combine(Path, p))
        Next
        Dim dir As String() = {"Stories", "Records", "Notes", "Publish"}
        For Each p As String In dir
            f = f And IO.Directory.Exists(IO.Path.Combine(Path, p))
        Next
        Return f
    End Function
    '检查项目是否已被别的进程锁定
    Private Shared Function ISLockProject(ByVal p As String) As Boolean
        If IO.File.Exists(p) Then
            Try
                Dim fs As FileStream = File.Open(p, FileMode.OpenOrCreate, FileAccess.Read, FileShare.Write)
                fs.Close()
            Catch ex As Exception
                Return True             '文件已被锁定
            End Try
            Return False                  '文件没被锁定
        Else
            Return False                  '文件不存在，故认为他没被锁定
        End If
    End Function
    '创建新项目
    Public Shared Function CreatANewProject(ByVal DirPath As String, _
                                            Name As String, Author As String, Tag As String, Detail As String) As String
        '建立一个目录
        Dim path As String = IO.Path.Combine(DirPath, Name)
        If IO.Directory.Exists(path) Then Return ""
        Dim Pf As String = path & ".manu"
        If IO.File.Exists(Pf) Then Return ""
        IO.Directory.CreateDirectory(path)
        '建立文件夹
        '建立xml文件
        Dim pp As XElement, xP As XElement, Xe As XElement

        xP = New XElement(Namespaces.Project_Namespace.GetName("Project"))
        xP.Add(New XAttribute("AppVersion", "1.0"))
        ' This xmlns attribute equals the element's own namespace, so the saved root declares it
        ' as the default namespace and the children are written without prefixes. The same pattern
        ' is used for every file below.
        xP.Add(New XAttribute("xmlns", Namespaces.Project_Namespace.NamespaceName))
        pp = xP
        Xe = New XElement(Namespaces.Project_Namespace.GetName("Novel"))
        pp.Add(Xe)
        xP = New XElement(Namespaces.Project_Namespace.GetName("Titel"))
        xP.Add(Name)
        Xe.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("Author"))
        xP.Add(Author)
        Xe.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("Tag"))
        xP.Add(Tag)
        Xe.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("Detail"))
        xP.Add(Detail)
        Xe.Add(xP)

        ' Adding empty text makes Last save as an open and close tag pair instead of a
        ' self-closing element. UpperToLastOpen replaces it on the first Save.
        xP = New XElement(Namespaces.Project_Namespace.GetName("Last"))
        xP.Add("")
        pp.Add(xP)

        ' F1 to F10 match the 1 to 10 range accepted by SetQuickInputKey and InstrQuickInput, and
        ' each key starts empty. CurrentIndex is not read anywhere in this class.
        xP = New XElement(Namespaces.Project_Namespace.GetName("QuickInput"))
        xP.Add(New XAttribute("CurrentIndex", "0"))
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F1"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F2"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F3"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F4"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F5"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F6"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F7"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F8"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F9"))
        xP.Add(Xe)
        Xe = New XElement(Namespaces.Project_Namespace.GetName("F10"))
        xP.Add(Xe)
        pp.Add(xP)

        ' The initial texts are ones the typed properties can convert: index ids 0 and 0, QDID -1,
        ' AutoChapter True, VolumeChapter False and format 1.
        xP = New XElement(Namespaces.Project_Namespace.GetName("RecordsIndexShowId"))
        xP.Add("0")
        pp.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("StoryIndexShowId"))
        xP.Add("0")
        pp.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("QDID"))
        xP.Add("-1")
        pp.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("AutoChapter"))
        xP.Add("True")
        pp.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("VolumeChapter"))
        xP.Add("False")
        pp.Add(xP)
        xP = New XElement(Namespaces.Project_Namespace.GetName("ChapterNumberFormate"))
        xP.Add("1")
        pp.Add(xP)


        ' The .manu file is written before the index files and subfolders. OpenAProject accepts
        ' the project only once ISProjectPath finds all of them.
        pp.Save(Pf)

        ' The Publish root starts with maxid 0 and one empty Volume. ReChapterByOption treats the
        ' root's direct children as volumes.
        xP = New XElement(Namespaces.Publish_Namespace.GetName("Publish"))
        xP.Add(New XAttribute("xmlns", Namespaces.Publish_Namespace.NamespaceName))
        xP.Add(New XAttribute("maxid", "0"))
        Xe = New XElement(Namespaces.Publish_Namespace.GetName("Volume"))
        Xe.Add(New XAttribute("Name", "正文"))
        Xe.Add("")
        xP.Add(Xe)
        xP.Save(IO.Path.Combine(path, "Publish.manux"))

        '建立publish文件

        xP = New XElement(Namespaces.StoryIndex_Namespace.GetName("StoryIndex"))
        xP.Add(New XAttribute("xmlns", Namespaces.StoryIndex_Namespace.NamespaceName))
        xP.Add(New XAttribute("maxid", "0"))
        xP.Add(New XAttribute("maxgroupeid", "0"))
        Xe = New XElement(Namespaces.StoryIndex_Namespace.GetName("g"))
        Xe.Add(New XAttribute("i", "0"))
        Xe.Add(New XAttribute("n", "未命名"))
        xP.Add(Xe)
        xP.Save(IO.Path.Combine(path, "StoryIndex.manux"))
        '建立StoryIndex.manux文件

        xP = New XElement(Namespaces.RecordsIndex_Namespace.GetName("RecordsIndex"))
        xP.Add(New XAttribute("xmlns", Namespaces.RecordsIndex_Namespace.NamespaceName))
        xP.Add(New XAttribute("maxid", "0"))
        xP.Add(New XAttribute("maxindexid", "0"))
        Xe = New XElement(Namespaces.RecordsIndex_Namespace.GetName("i"))
        Xe.Add(New XAttribute("i", "0"))
        Xe.Add(New XAttribute("n", Name & "默认"))
        xP.Add(Xe)
        xP.Save(IO.Path.Combine(path, "RecordsIndex.manux"))
        'RecordsIndex.manux

        xP = New XElement(Namespaces.Notes_Namespace.GetName("NotesIndex"))
        xP.Add(New XAttribute("maxid", "-1"))
        xP.Add(New XAttribute("xmlns", Namespaces.Notes_Namespace.NamespaceName))
        xP.Save(IO.Path.Combine(path, "NotesIndex.manux"))
        'NotesIndex.manux

        '建立文件结构
        IO.Directory.CreateDirectory(IO.Path.Combine(path, "Stories"))
        IO.Directory.CreateDirectory(IO.Path.Combine(path, "Records"))
        IO.Directory.CreateDirectory(IO.Path.Combine(path, "Notes"))
        IO.Directory.CreateDirectory(IO.Path.Combine(path, "Publish"))

        ' File.Copy does not overwrite, which is not an issue here because the folder was created
        ' empty just above.
        System.IO.File.Copy(DefaultResources.DefaultCover, System.IO.Path.Combine(path, "Cover.jpg"))
        System.IO.File.Copy(DefaultResources.DefaultIcon, System.IO.Path.Combine(path, "Cover.ico"))

        Return Pf
    End Function
#End Region
#End Region
#Region "处理StoryIndex"
    ''' <summary>
    ''' Declared WithEvents so that _StoryIndexXESources_Changed clears _havesave on any edit inside
    ''' the tree.
    ''' </summary>
    Private WithEvents _StoryIndexXESources As XElement
    ''' <summary>
    ''' Returns Nothing while no project is open. Code inside this class mostly uses the field
    ''' directly.
    ''' </summary>
    Friend ReadOnly Property StoryIndexXESources As XElement
        Get
            If Not HaveOpened Then Return Nothing
            Return _StoryIndexXESources
        End Get
    End Property
    '处理StoryIndex 是不可以 略去子目录（目录层）的
    Friend ReadOnly Property StoryIndexCount As Integer
        Get
            ' Counts s entries anywhere under the root, at any group depth, whose b attribute is
            ' still "f", which is the value CreatStoryIndexXelement gives them.
            Dim q As IEnumerable(Of XElement) = _
                _StoryIndexXESources.Descendants(Namespaces.StoryIndex_Namespace.GetName("s")).Where( _
                                                Function(XE)
                                                    Return XE.@b.ToString = "f"
                                                End Function)
            Return q.Count
        End Get
    End Property
    '添加一个新的Story
    Friend Function CreatNewStory(ByVal Titel As String, ByVal g As Integer, Optional instr As Integer = -1, Optional Detail As String = "") As Integer
        Dim xee As XElement
        Try
            xee = _StoryIndexXESources.Elements(Namespaces.StoryIndex_Namespace.GetName("g")).Where( _
                                                Function(x)
                                                    Return CInt(x.@i) = g
                                                End Function).First
            Return CreatNewStory(Titel, xee, instr, Detail)
        Catch ex As Exception
            Throw New Exception(" 啊呀，我好像做错了神马……", ex)
        End Try
    End Function
    '往一个Gxe添加新的Story
    Friend Function CreatNewStory(ByVal Titel As String, ByVal xe As XElement, Optional instr As Integer = -1, _
                                  Optional ByVal Detail As String = "") As Integer
        ' Returns -1 when no project is open or when xe is not a g element of the StoryIndex
        ' namespace.
        If Not HaveOpened Then Return -1
        If Not xe.Name = Namespaces.StoryIndex_Namespace.GetName("g") Then Return -1
        ' The new id is maxid plus one, converted from the attribute text. Example: maxid 4 gives
        ' id 5, and StoryDir with True creates the folder Stories\5 if it is missing.
        Dim id As Integer = _StoryIndexXESources.@maxid.ToString
        id += 1
        Dim p As String = Me.StoryDir(id, True)
        ' A folder for an id above maxid that already holds a .manux file is left over from a
        ' story that was written but never saved. Only the first file that GetFiles returns is
        ' tested. Recovery runs, and the new maxid is saved at once so the recovered entries are
        ' on disk before the new story is made.
        Dim f() As String = IO.Directory.GetFiles(p)
        If f.Count > 0 Then
            If IO.Path.GetExtension(f.First) = ".manux" Then
                id = CleanStoryFloader(id, xe)
                _StoryIndexXESources.@maxid = id
                Me.Save()
            End If
        End If
        ' The folder is recomputed because recovery may have moved id further along.
        p = Me.StoryDir(id, True)
        Dim x1 As XElement, x2 As XElement
        ' info.manux holds the Titel, Images, Detail and MainLine elements. CleanStoryFloader
        ' later reads Titel from this file to rebuild a lost index entry.
        x2 = New XElement(Namespaces.Story_Namespace.GetName("Story"))
        x2.Add(New XAttribute("xmlns", Namespaces.Story_Namespace.NamespaceName))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("Titel"), Titel))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("Images"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("Detail"), Detail))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("MainLine"), ""))

        x2.Save(IO.Path.Combine(p, "info.manux"))

        ' manu.manux starts with a single version entry numbered 0. The cd attribute uses a fixed
        ' format, while ld uses Now.ToString, whose format follows the current culture.
        x2 = New XElement(Namespaces.Version_Namespace.GetName("version"))
        x2.Add(New XAttribute("xmlns", Namespaces.Version_Namespace.NamespaceName))
        x1 = New XElement(Namespaces.Version_Namespace.GetName("v"))
        x1.Add(New XAttribute("v", "0"))
        x1.Add(New XAttribute("cd", Now.ToString("yyyy年MM月dd日HH时mm分")))
        x1.Add(New XAttribute("ld", Now.ToString))
        x1.Add(New XAttribute("n", "初稿"))
        x1.Add("")
        x2.Add(x1)
        x2.Save(IO.Path.Combine(p, "manu.manux"))

        x2 = New XElement(Namespaces.Story_Namespace.GetName("Summ"))
        x2.Add(New XAttribute("xmlns", Namespaces.Story_Namespace.NamespaceName))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("inone"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("mood"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("felling"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("reason"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("effect"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("favorit"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("dislike"), ""))
        x2.Add(New XElement(Namespaces.Story_Namespace.GetName("other"), ""))

        x2.Save(IO.Path.Combine(p, "summ.manux"))
        '建立summ文件

        x2 = New XElement(Namespaces.Property_Namespace.GetName("Properties"))
        x2.Add(New XAttribute("xmlns", Namespaces.Property_Namespace.NamespaceName))
        x2.Add("")
        x2.Save(IO.Path.Combine(p, "property.manux"))


        IO.Directory.CreateDirectory(IO.Path.Combine(p, "image"))

        ' The index entry is added only after all files exist, and maxid is raised last.
        x1 = CreatStoryIndexXelement(id, Titel)
        Dim l As Integer = xe.Elements.Count

        ' instr is the position among the group's children to insert before. Example: with 3
        ' children, instr 1 makes the new entry the second child and instr 0 the first. A negative
        ' value, or 3 or more, appends it instead.
        If instr >= 0 AndAlso instr < l Then
            xe.Elements().ElementAt(instr).AddBeforeSelf(x1)
        Else
            xe.Add(x1)
        End If
        ' maxid changes only in memory. If the program ends without a Save, the story folder stays
        ' on disk and the next CreatNewStory finds it at maxid plus one, which starts the recovery
        ' path.
        _StoryIndexXESources.@maxid = id
        Return id
    End Function
    '创建一个新的StoryIndexXElement
    Private Function CreatStoryIndexXelement(i As Integer, n As String) As XElement
        Return New XElement(Namespaces.StoryIndex_Namespace.GetName("s"), _
                        New XAttribute("i", i), New XAttribute("b", "f"), New XAttribute("c", "f"), New XAttribute("n", n))
    End Function

    ''' <summary>
    ''' Called with the first unused id and the group that is receiving the new story. It returns
    ''' the id the new story should take. Both branches scan upward from i and delete every folder
    ''' that lacks info.manux.
    ''' </summary>
    Private Function CleanStoryFloader(ByVal i As Integer, ByVal xe As XElement) As Integer
        '先询问用户
        If DialoadFunction.MsgBox("发现上次工作中意外（或因未保存）丢失的文件，是否修复？（选否将删除所有这样的文件！）", True, True) Then
            Dim missesInARow As Integer = 0, recoveredCount As Integer = 0, nextId As Integer = i
            ' The loop ends once ten ids in a row have no usable folder; Integer.MaxValue is only
            ' a formal upper bound.
            For id As Integer = i To Integer.MaxValue
                Dim storyDir As String = Me.StoryDir(id, False)
                Dim infoPath As String = IO.Path.Combine(storyDir, "info.manux")
                If IO.Directory.Exists(storyDir) AndAlso IO.File.Exists(infoPath) Then
                    '目常目录合格
                    '检查StoryIndex.manux（现在的）中是否已有他
                    Dim count As Integer = _StoryIndexXESources.Descendants(Namespaces.StoryIndex_Namespace.GetName("s")).Where(Function(entry) CInt(entry.@i) = id).Count
                    If count = 0 Then
                        '说明他不在索引中,将他加入索引
                        Dim x1 As XElement = XElement.Load(infoPath)
                        xe.Add(CreatStoryIndexXelement(id, x1.Elements(Namespaces.Story_Namespace.GetName("Titel")).First.Value))
                    End If
                    ' Folders that are already indexed are counted as recovered too, so the
                    ' message can report more items than were actually added.
                    recoveredCount += 1
                    ' nextId ends one past the last usable folder. Example: i = 5, folders 5 and 7
                    ' usable, 6 and 8 to 17 missing. At 5 nextId becomes 6; at 7 missesInARow is 1,
                    ' so nextId becomes 8. The new story then gets id 8, and maxid is set to 8.
                    nextId += missesInARow + 1
                    missesInARow = 0
                Else
                    If IO.Directory.Exists(storyDir) Then IO.Directory.Delete(storyDir, True)
                    missesInARow += 1
                End If
                If missesInARow >= 10 Then Exit For
            Next
            DialoadFunction.MsgBox("找回" & recoveredCount & "个故事项！", False, False)
            Return nextId
        Else
            ' The "no" branch deletes every folder whose id is not in the index, and every folder
            ' without info.manux. Here missingCount counts only ids with no folder at all, and it
            ' is never reset, so the scan stops after ten such ids over the whole scan.
            Dim missingCount As Integer = 0, nextId As Integer = i
            For id As Integer = i To Integer.MaxValue
                Dim storyDir As String = Me.StoryDir(id, False)
                Dim infoPath As String = IO.Path.Combine(storyDir, "info.manux")
                If IO.Directory.Exists(storyDir) AndAlso IO.File.Exists(infoPath) Then
                    '目常目录合格
                    '检查StoryIndex.manux（现在的）中是否已有他
                    Dim count As Integer = _StoryIndexXESources.Descendants(Namespaces.StoryIndex_Namespace.GetName("s")).Where(Function(entry) CInt(entry.@i) = id).Count
                    If count = 0 Then
                        IO.Directory.Delete(storyDir, True)
                    Else
                        nextId = id + 1
                    End If
                Else
                    If IO.Directory.Exists(storyDir) Then
                        IO.Directory.Delete(storyDir, True)
                    Else
                        missingCount += 1
                    End If
                End If
                If missingCount >= 10 Then Exit For
            Next
            Return nextId
        End If
    End Function

    '向一个StoryxeIndex添加新的Gxe
    Friend Function AddNewStoryIndexGroupe(ByVal Titel As String) As Integer
        ' maxgroupeid starts at 0, so the first added group gets id 1. The group is always
        ' appended to the root, so story groups stay one level deep, and the returned id is what
        ' CreatNewStory's group-number overload looks up.
        Dim num As Integer = CInt(_StoryIndexXESources.@maxgroupeid) + 1
        _StoryIndexXESources.@maxgroupeid = num
        Dim x As New XElement(Namespaces.StoryIndex_Namespace.GetName("g"), _
                              New XAttribute("i", num), _
                              New XAttribute("n", Titel))
        _StoryIndexXESources.Add(x)
        Return num
    End Function
#End Region
#Region "处理RecordsIndex"
    ''' <summary>
    ''' Declared WithEvents so that _RecordsIndexXESources_Changed clears _havesave on any edit
    ''' inside the tree.
    ''' </summary>
    Private WithEvents _RecordsIndexXESources As XElement
    Friend ReadOnly Property RecordsIndexXESources As XElement
        Get
            If Not HaveOpened Then Return Nothing
            Return _RecordsIndexXESources
        End Get
    End Property
    ''' <summary>
    ''' Counts r entries at any depth whose d attribute is still "f", which is the value
    ''' CreatRecordIndexXelement gives them.
    ''' </summary>
    Friend ReadOnly Property RecordsIndexCount As Integer
        Get
            Dim q As IEnumerable(Of XElement) = _
                _RecordsIndexXESources.Descendants(Namespaces.RecordsIndex_Namespace.GetName("r")).Where( _
                                                Function(XE)
                                                    Return XE.@d.ToString = "f"
                                                End Function)
            Return q.Count
        End Get
    End Property
    '添加一个新的Records
    Friend Function CreatNewRecord(ByVal Titel As String, ByVal i As Integer, Optional instr As Integer = -1, Optional Detail As String = "") As Integer
        Dim xee As XElement
        Try
            xee = _RecordsIndexXESources.Descendants(Namespaces.RecordsIndex_Namespace.GetName("i")).Where( _
                                                Function(x)
                                                    Return CInt(x.@i) = i
                                                End Function).First
            Return CreatNewRecord(Titel, xee, instr, Detail)
        Catch ex As Exception
            Throw New Exception(" 啊呀，我好像做错了神马……", ex)
        End Try
    End Function
    '往一个indexxe添加新的Records
    Friend Function CreatNewRecord(ByVal Titel As String, ByVal xe As XElement, Optional instr As Integer = -1, Optional Detail As String = "") As Integer
        ' Follows the same id, recovery and insertion steps as CreatNewStory. A record only gets
        ' info.manux, property.manux and an image folder.
        If Not HaveOpened Then Return -1
        If Not xe.Name = Namespaces.RecordsIndex_Namespace.GetName("i") Then Return -1
        Dim id As Integer = _RecordsIndexXESources.@maxid.ToString
        id += 1
        Dim p As String = Me.RecordDir(id, True)
        Dim f() As String = IO.Directory.GetFiles(p)
        If f.Count > 0 Then
            If IO.Path.GetExtension(f.First) = ".manux" Then
                id = CleanRecordFloader(id, xe)
                _RecordsIndexXESources.@maxid = id
                Me.Save()
            End If
        End If
        p = Me.RecordDir(id, True)
        Dim x1 As XElement, x2 As XElement
        x2 = New XElement(Namespaces.Record_Namespace.GetName("Record"))
        x2.Add(New XAttribute("xmlns", Namespaces.Record_Namespace.NamespaceName))
        x2.Add(New XElement(Namespaces.Record_Namespace.GetName("Titel"), Titel))
        x2.Add(New XElement(Namespaces.Record_Namespace.GetName("Images"), ""))
        x2.Add(New XElement(Namespaces.Record_Namespace.GetName("Detail"), Detail))

        x2.Save(IO.Path.Combine(p, "info.manux"))

        x2 = New XElement(Namespaces.Property_Namespace.GetName("Properties"))
        x2.Add(New XAttribute("xmlns", Namespaces.Property_Namespace.NamespaceName))
        x2.Add("")
        x2.Save(IO.Path.Combine(p, "property.manux"))

        IO.Directory.CreateDirectory(IO.Path.Combine(p, "image"))

        x1 = CreatRecordIndexXelement(id, Titel)
        Dim l As Integer = xe.Elements.Count

        If instr >= 0 AndAlso instr < l Then
            xe.Elements().ElementAt(instr).AddBeforeSelf(x1)
        Else
            xe.Add(x1)
        End If
        _RecordsIndexXESources.@maxid = id
        Return id
    End Function
    '创建一个新的RecordIndexXElement
    Private Function CreatRecordIndexXelement(i As Integer, n As String) As XElement
        Return New XElement(Namespaces.RecordsIndex_Namespace.GetName("r"), _
                        New XAttribute("i", i), New XAttribute("d", "f"), New XAttribute("n", n))
    End Function

    ''' <summary>
    ''' Works like CleanStoryFloader but over the Records folders and r entries. Restored entries go
    ''' into group xe, and the return value is the id for the new record.
    ''' </summary>
    Private Function CleanRecordFloader(ByVal i As Integer, ByVal xe As XElement) As Integer
        '先询问用户
        If DialoadFunction.MsgBox("发现上次工作中意外（或因未保存）丢失的文件，是否修复？（选否将删除所有这样的文件！）", True, True) Then
            Dim missesInARow As Integer = 0, recoveredCount As Integer = 0, nextId As Integer = i
            For id As Integer = i To Integer.MaxValue
                Dim recordDir As String = Me.RecordDir(id, False)
                Dim infoPath As String = IO.Path.Combine(recordDir, "info.manux")
                If IO.Directory.Exists(recordDir) AndAlso IO.File.Exists(infoPath) Then
                    '目常目录合格
                    '检查RecordsIndex.manux（现在的）中是否已有他
                    Dim count As Integer = _RecordsIndexXESources.Descendants(Namespaces.RecordsIndex_Namespace.GetName("r")).Where(Function(entry) CInt(entry.@i) = id).Count
                    If count = 0 Then
                        '说明他不在索引中,将他加入索引
                        Dim x1 As XElement = XElement.Load(infoPath)
                        xe.Add(CreatRecordIndexXelement(id, x1.Elements(Namespaces.Record_Namespace.GetName("Titel")).First.Value))
                    End If
                    recoveredCount += 1
                    nextId += missesInARow + 1
                    missesInARow = 0
                Else
                    If IO.Directory.Exists(recordDir) Then IO.Directory.Delete(recordDir, True)
                    missesInARow += 1
                End If
                If missesInARow >= 10 Then Exit For
            Next
            DialoadFunction.MsgBox("找回" & recoveredCount & "个档案！", False, False)
            Return nextId
        Else
            Dim missingCount As Integer = 0, nextId As Integer = i
            For id As Integer = i To Integer.MaxValue
                Dim recordDir As String = Me.RecordDir(id, False)
                Dim infoPath As String = IO.Path.Combine(recordDir, "info.manux")
                If IO.Directory.Exists(recordDir) AndAlso IO.File.Exists(infoPath) Then
                    '目常目录合格
                    '检查RecordsIndex.manux（现在的）中是否已有他
                    Dim count As Integer = _RecordsIndexXESources.Descendants(Namespaces.RecordsIndex_Namespace.GetName("r")).Where(Function(entry) CInt(entry.@i) = id).Count
                    If count = 0 Then
                        IO.Directory.Delete(recordDir, True)
                    Else
                        nextId = id + 1
                    End If
                Else
                    If IO.Directory.Exists(recordDir) Then
                        IO.Directory.Delete(recordDir, True)
                    Else
                        missingCount += 1
                    End If
                End If
                If missingCount >= 10 Then Exit For
            Next
            Return nextId
        End If
    End Function
    '向一个RecordssxeIndex添加新的Gxe
    Friend Function AddNewRecordIndexGroupe(ByVal Titel As String, ByVal Parent As XElement) As Integer            '新建一个组
        Dim num As Integer = CInt(_RecordsIndexXESources.@maxgroupeid) + 1
        _RecordsIndexXESources.@maxgroupeid = num
        Dim x As New XElement(Namespaces.RecordsIndex_Namespace.GetName("i"), _
                              New XAttribute("i", num), _
                              New XAttribute("n", Titel))
        If GetRecordIndexLevel(Parent) < 5 Then
            Parent.Add(x)
        Else
            Parent.AddAfterSelf(x)
        End If
        Return num
    End Function
    '获取一个Gxe的level
    Friend Function GetRecordIndexLevel(ByVal group As XElement) As Byte
        ' Throws unless the element is an i group of the RecordsIndex namespace.
        If Not (group.Name.Namespace = Namespaces.RecordsIndex_Namespace AndAlso group.Name.LocalName = "i") Then
            Throw New Exception("貌似我又一次做错了神马……")
        End If
        ' Counts the groups from this one upward until it reaches a group with i 0 or the
        ' RecordsIndex root. Example: a child of the i 0 group gives 1 and a grandchild gives 2. A
        ' group placed directly under the root with a non-zero i also gives 1.
        Dim level As Byte = 0
        Dim node As XElement = group
        Do
            If CInt(node.@i) = 0 Then Exit Do
            level += 1
            node = node.Parent
        Loop While Not node.Name.LocalName = "RecordsIndex"

        Return level
    End Function
#End Region
#Region "处理Publish.manux"
    ''' <summary>
    ''' Declared WithEvents so that _PublishXESources_Changed clears _havesave on any edit inside
    ''' the tree.
    ''' </summary>
    Private WithEvents _PublishXESources As XElement
    Friend ReadOnly Property PublishXESources As XElement
        Get
            If Not HaveOpened Then Return Nothing
            Return _PublishXESources
        End Get
    End Property
    ''' <summary>
    ''' Counts every Chapter element at any depth, in every volume.
    ''' </summary>
    Friend ReadOnly Property publishCount As Integer
        Get
            Return _PublishXESources.Descendants(Namespaces.Publish_Namespace.GetName("Chapter")).Count
        End Get
    End Property
    ''' <summary>
    ''' With VolumeChapter each volume is numbered from 1 (3 and 2 chapters get Nu 1, 2, 3 and
    ''' 1, 2); without it, numbering runs in document order across volumes (Nu 1 to 5).
    ''' </summary>
    Private Sub ReChapterByOption()
        If VolumeChapter Then
            ' Every direct child of the Publish root is treated as a volume. ReChapter(q) numbers
            ' only the Chapter elements directly inside it.
            For Each p As XElement In PublishXESources.Elements
                Me.ReChapter(p)
            Next
        Else
            Me.ReChapter()
        End If
    End Sub
    '重新更新序号
    Private Sub ReChapter()
        With Me.PublishXESources
            Dim i As Integer = 0
            ' Descendants yields the chapters in document order, so numbering continues from one
            ' volume into the next.
            For Each p As XElement In .Descendants(Namespaces.Publish_Namespace.GetName("Chapter"))
                i += 1
                p.@Nu = i
            Next
        End With
    End Sub
    '重新更新序号
    Private Sub ReChapter(ByVal q As XElement)
        Dim i As Integer = 0
        For Each p As XElement In q.Elements(Namespaces.Publish_Namespace.GetName("Chapter"))
            i += 1
            p.@Nu = i
        Next
    End Sub

#End Region
#Region "处理Note.manux"
    Private WithEvents _NotesIndexXESources As XElement
    Friend ReadOnly Property NotesIndexXESources As XElement
        Get
            If Not HaveOpened Then Return Nothing
            Return _NotesIndexXESources
        End Get
    End Property
    Friend ReadOnly Property notesindexCount As Integer
        Get
            Return _NotesIndexXESources.Descendants(Namespaces.Notes_Namespace.GetName("N")).Count
        End Get
    End Property
    ''' <summary>
    ''' Allocates the next note ID from maxid. The new note is placed before the first child whose
    ''' Top is false, so it heads the unpinned notes and stays after the pinned ones. Example: Top
    ''' values True, True, False put it in third place. If every child is Top, it goes after the
    ''' last child; an empty index simply receives it.
    ''' </summary>
    Friend Function CreacNewNote() As FileEdiWindow
        Dim num As Integer = CInt(Me.NotesIndexXESources.@maxid) + 1
        Me.NotesIndexXESources.@maxid = num
        Dim x As XElement
        Dim P As IEnumerator(Of XElement) = Me.NotesIndexXESources.Elements().GetEnumerator
        Dim y As XElement
        If P.MoveNext Then
            y = P.Current
            Do While CBool(y.@Top)
                If Not P.MoveNext Then Exit Do
                y = P.Current
            Loop
            x = New XElement(Namespaces.Notes_Namespace.GetName("N"), New XAttribute("ID", num), New XAttribute("Top", False), New XAttribute("Cd", Now.ToString("yyyy年MM月dd日HH时mm分")), New XAttribute("Ld", Now.ToString("yyyy-MM-dd HH:mm:ss")), "一条新的笔记")
            If Not CBool(y.@Top) Then
                y.AddBeforeSelf(x)
            Else
                y.AddAfterSelf(x)
            End If

        Else
            x = New XElement(Namespaces.Notes_Namespace.GetName("N"), New XAttribute("ID", num), New XAttribute("Top", False), New XAttribute("Cd", Now.ToString("yyyy年MM月dd日HH时mm分")), New XAttribute("Ld", Now.ToString("yyyy-MM-dd HH:mm:ss")), "一条新的笔记")
            Me.NotesIndexXESources.Add(x)
        End If
        ' Example: num 0 gives the key "FN0", which NewWindowForKey sends to NoteEdit_Get, where
        ' it is matched against the ID attribute.
        Return OpenEditWindow("FN" & num)
    End Function
#End Region
#Region "项目是否已编辑（比如窗口已被关闭等）"
    ''' <summary>
    ''' Set True after a successful open and at the end of Save. Cleared by the Changed handler of
    ''' any of the five trees.
    ''' </summary>
    Dim _havesave As Boolean

    ''' <summary>
    ''' True only when the flag is set and every cached window reports HasSaved. Unlike
    ''' GetAllEditWindow, this includes windows that are not loaded.
    ''' </summary>
    Friend ReadOnly Property HaveSaved As Boolean
        Get
            '所有的都必须是已保存的
            Dim f As Boolean
            f = _havesave
            For Each p As FileEdiWindow In _EditPageCollection.Values
                f = p.HasSaved And f
            Next
            Return f
        End Get
    End Property
    ''' <summary>
    ''' LINQ to XML raises Changed on the changed node and on each of its ancestors, so an edit
    ''' anywhere inside a tree reaches these handlers. WithEvents moves the handler to the new tree
    ''' each time the field is reassigned on open.
    ''' </summary>
    Private Sub _NotesIndexXESources_Changed(sender As Object, e As System.Xml.Linq.XObjectChangeEventArgs) Handles _NotesIndexXESources.Changed
        _havesave = False
    End Sub

    Private Sub _PublishXESources_Changed(sender As Object, e As System.Xml.Linq.XObjectChangeEventArgs) Handles _PublishXESources.Changed
        _havesave = False
    End Sub

    Private Sub _RecordsIndexXESources_Changed(sender As Object, e As System.Xml.Linq.XObjectChangeEventArgs) Handles _RecordsIndexXESources.Changed
        _havesave = False
    End Sub

    Private Sub _StoryIndexXESources_Changed(sender As Object, e As System.Xml.Linq.XObjectChangeEventArgs) Handles _StoryIndexXESources.Changed
        _havesave = False
    End Sub

    Private Sub XESources_Changed(sender As Object, e As System.Xml.Linq.XObjectChangeEventArgs) Handles XESources.Changed
        _havesave = False
    End Sub
#End Region
#Region "管理文档页面"
    ''' <summary>
    ''' Keys start with L for list windows or F for file windows followed by a numeric id; see
    ''' NewWindowForKey. A new dictionary is created on each open.
    ''' </summary>
    Private _EditPageCollection As Dictionary(Of String, FileEdiWindow)

    ''' <summary>
    ''' Saves every cached window whose HasSaved is false, loaded or not.
    ''' </summary>
    Private Sub SaveAllOpenFile()
        If Not HaveOpened Then Exit Sub
        For Each p As KeyValuePair(Of String, FileEdiWindow) In _EditPageCollection
            If Not p.Value.HasSaved Then
                p.Value.Save()
            End If
        Next
    End Sub
    ''' <summary>
    ''' The windows are copied into a list first so the loop does not enumerate the dictionary
    ''' itself; removing an entry during a For Each over a Dictionary would throw. With AskUser
    ''' there is a single prompt for all windows, and Cancel returns before any window is closed.
    ''' </summary>
    Private Sub CloseAllOpenFile(ByVal s As SaveState, ByRef cencel As Boolean)
        Dim windows As New List(Of FileEdiWindow)
        For Each p As FileEdiWindow In _EditPageCollection.Values
            windows.Add(p)
        Next
        Dim ss As SaveState = s
        If s = SaveState.AskUser Then
            Select Case DialoadFunction.AskSave("所有文件")
                Case AskSaveResault.Save
                    ss = SaveState.Save
                Case AskSaveResault.NoSave
                    ss = SaveState.NoSave
                Case AskSaveResault.Cancel

                    cencel = True
                    Exit Sub
            End Select
        End If
        For Each p As FileEdiWindow In windows
            p.Close(ss)
        Next
    End Sub
    '获取所有已打开的FileEdiWindow
    Friend Function GetAllEditWindow() As List(Of FileEdiWindow)
        Dim v As New List(Of FileEdiWindow)
        If Not HaveOpened Then Return v
        For Each s As KeyValuePair(Of String, FileEdiWindow) In _EditPageCollection
            If s.Value.IsLoad Then v.Add(s.Value)
        Next
        Return v
    End Function
    Default Friend ReadOnly Property EditPageCollection_Item(key As String) As FileEdiWindow
        Get
            ' Nothing is returned for a closed project, for a Nothing or empty key, and for a key
            ' that is not cached.
            If Not HaveOpened Or IsNothing(key) Or key = "" Then Return Nothing
            If _EditPageCollection.ContainsKey(key) Then
                Return _EditPageCollection(key)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gives back the cached window for the key, or builds one. Only windows that are not Nothing
    ''' are cached, so an unknown key returns Nothing each time and is tried again on the next call.
    ''' </summary>
    Friend Function OpenEditWindow(key As String) As FileEdiWindow
        If Not HaveOpened Then Return Nothing
        Dim p As FileEdiWindow = EditPageCollection_Item(key)
        If Not IsNothing(p) Then Return p
        p = NewWindowForKey(key)
        If Not IsNothing(p) Then _EditPageCollection.Add(key, p)
        Return p
    End Function
    ''' <summary>
    ''' The first character picks the family and the second the window type. The key needs at least
    ''' two characters, or key(0) or key(1) throws. L keys give singleton lists: LN notes list, LL,
    ''' LE and LF the story-and-record windows, LP the publish list. F keys carry an id after two
    ''' letters: FN note, FR record, FS story, FP chapter. S keys have no cases and give Nothing.
    ''' </summary>
    Private Function NewWindowForKey(key As String) As FileEdiWindow
        If key(0) = "L" Then
            Select Case key(1)
                Case "N"
                    Return NoteList_Get()
                Case "L"
                    Return SandRList_Get()
                Case "E"
                    Return SandREdit_Get()
                Case "F"
                    Return SandRFill_Get()
                Case "P"
                    Return PublishList_Get()
            End Select
        ElseIf key(0) = "F" Then
            Select Case key(1)
                Case "N"
                    Return NoteEdit_Get(key)
                Case "R"
                    Return RecordEdit_Get(key)
                Case "S"
                    Return StoryEdit_Get(key)
                Case "P"
                    Return PublishEdit_Get(key)
            End Select
        ElseIf key(0) = "S" Then
            Select Case key(1)

            End Select
        End If
        Return Nothing
    End Function

#Region "获取NoteList"
    Private Function NoteList_Get() As FileEdiWindow
        Return New Author.NotesIndexWindow
    End Function
#End Region
#Region "获取SandRList"
    ''' <summary>
    ''' LL, LE and LF exclude each other. Opening any one of them first closes the other two without
    ''' saving.
    ''' </summary>
    Private Function SandRList_Get() As FileEdiWindow
        Dim P As FileEdiWindow = Me.EditPageCollection_Item("LE")
        If Not IsNothing(P) Then
            P.Close(SaveState.NoSave)
        End If
        P = Me.EditPageCollection_Item("LF")
        If Not IsNothing(P) Then
            P.Close(SaveState.NoSave)
        End If
        Return New StoryandRecordList
    End Function


#End Region

#Region "获取SandREdit"
    Private Function SandREdit_Get() As FileEdiWindow
        Dim P As FileEdiWindow = Me.EditPageCollection_Item("LL")
        If Not IsNothing(P) Then
            P.Close(SaveState.NoSave)
        End If
        P = Me.EditPageCollection_Item("LF")
        If Not IsNothing(P) Then
            P.Close(SaveState.NoSave)
        End If
        Return New RecordAndStoryEditWindow
    End Function

#End Region
#Region "获取SandRFill"
    Private Function SandRFill_Get() As FileEdiWindow
        Dim P As FileEdiWindow = Me.EditPageCollection_Item("LE")
        If Not IsNothing(P) Then
            P.Close(SaveState.NoSave)
        End If
        P = Me.EditPageCollection_Item("LL")
        If Not IsNothing(P) Then
            P.Close(SaveState.NoSave)
        End If
        Return New RecordsAndStoryFillWindow
    End Function
#End Region
#Region "获取PublishList"
    Private Function PublishList_Get() As FileEdiWindow
        Return New PublishList
    End Function


#End Region
#Region "获取Note"
    Private Function NoteEdit_Get(ByVal key As String) As FileEdiWindow
        ' Mid from position 3 drops the two-letter prefix. Example: "FN12" gives 12. CInt throws
        ' if the rest is not numeric. The window receives the note's index element, and no window
        ' is built when no N entry has that ID.
        Dim id As Integer = CInt(Mid(key, 3))
        Dim q = From l As XElement In Me.NotesIndexXESources.Descendants(Namespaces.Notes_Namespace.GetName("N")) _
                  Where (CInt(l.@ID) = id)
        Dim p As NoteEdit
        If q.Count > 0 Then
            p = New NoteEdit(q.First)
        Else
            p = Nothing
        End If
        Return p
    End Function

#End Region
#Region "获取RecordEdit"
    Private Function RecordEdit_Get(ByVal key As String) As FileEdiWindow
        ' Matches the id against the i attribute of r entries at any group depth.
        Dim id As Integer = CInt(Mid(key, 3))
        Dim q = From l As XElement In Me.RecordsIndexXESources.Descendants(Namespaces.RecordsIndex_Namespace.GetName("r")) _
                  Where (CInt(l.@i) = id)
        Dim p As RecordEdit
        If q.Count > 0 Then
            p = New RecordEdit(q.First)
        Else
            p = Nothing
        End If
        Return p
    End Function
#End Region
#Region "获取StoryEdit"
    Private Function StoryEdit_Get(ByVal key As String) As FileEdiWindow
        Dim id As Integer = CInt(Mid(key, 3))
        Dim q = From l As XElement In Me.StoryIndexXESources.Descendants(Namespaces.StoryIndex_Namespace.GetName("s")) _
                  Where (CInt(l.@i) = id)
        Dim p As StoryEdit
        If q.Count > 0 Then
            p = New StoryEdit(q.First)
        Else
            p = Nothing
        End If
        Return p
    End Function
#End Region
#Region "获取PublishEdit"
    Private Function PublishEdit_Get(ByVal key As String) As FileEdiWindow
        ' Chapters are matched by their id attribute, not by the Nu number that ReChapter assigns.
        Dim id As Integer = CInt(Mid(key, 3))
        Dim q = From l As XElement In Me.PublishXESources.Descendants(Namespaces.Publish_Namespace.GetName("Chapter")) _
                  Where (CInt(l.@id) = id)
        Dim p As PublishChapterWindow
        If q.Count > 0 Then
            p = New PublishChapterWindow(q.First)
        Else
            p = Nothing
        End If
        Return p
    End Function

#End Region
#End Region
#Region "关闭窗口"

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding True or False.
    ''' Dictionary.Remove does not throw for a key that is absent, so such a key still returns True.
    ''' </summary>
    Friend Function RemoveWindowFromCollection(ByVal key As String)

        Try
            Me._EditPageCollection.Remove(key)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Example: Directory "C:\Books\Tale" and id 7 give "C:\Books\Tale\Stories\7". The folder is
    ''' created when CreatDir is True, which is the default. Returns "" while no project is open.
    ''' </summary>
    Public Function StoryDir(ByVal id As Integer, Optional CreatDir As Boolean = True) As String
        If Not HaveOpened Then Return ""
        Dim p As String = IO.Path.Combine(Directory, "Stories", id)
        If CreatDir AndAlso Not IO.Directory.Exists(p) Then
            IO.Directory.CreateDirectory(p)
        End If
        Return p
    End Function
    ''' <summary>
    ''' Builds the path Records\id under the project folder and creates it when Creat is True.
    ''' Returns "" while no project is open.
    ''' </summary>
    Public Function RecordDir(ByVal id As Integer, Optional Creat As Boolean = True) As String
        If Not HaveOpened Then Return ""
        Dim p As String = IO.Path.Combine(Directory, "Records", id)
        If Creat AndAlso Not IO.Directory.Exists(p) Then
            IO.Directory.CreateDirectory(p)
        End If
        Return p
    End Function
    ''' <summary>
    ''' Returns a file path, Notes\id.manux, and creates nothing. Returns "" while no project is
    ''' open.
    ''' </summary>
    Public Function NotePath(ByVal id As Integer) As String
        If Not HaveOpened Then Return ""
        Return IO.Path.Combine(Directory, "Notes", id & ".manux")
    End Function
    ''' <summary>
    ''' Returns the file path Publish\id.manux under the project folder and creates nothing.
    ''' </summary>
    Public Function PublishPath(ByVal id As Integer) As String
        If Not HaveOpened Then Return ""
        Return IO.Path.Combine(Directory, "Publish", id & ".manux")
    End Function

End Class
