' A window for arranging the finalized-chapter index, working directly on the project's shared
' publish XML: volumes are children of the root and chapters are children of volumes. The list
' boxes show those elements through the window's data context. The buttons add, move, rename and
' delete them, and every reorder or deletion of chapters is followed by ReChapterNumber, which
' rewrites the Nu attributes according to the project's AutoChapter and VolumeChapter settings.
' The FileEdiWindow members let the project open the window through TryAct and drop it from its
' window collection under the code "LP" on closing. In full screen that closing is delayed by a
' fade driven by a timer.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xml.Linq

Public Class PublishList
    Implements FileEdiWindow

#Region "文件编辑窗口"
    ''' <summary>
    ''' SaveState is ignored and success is always reported; MyBase.Close raises the Closing event,
    ''' so the fade and the removal from the project still happen there.
    ''' </summary>
    Public Function Close(SaveState As SaveState) As Boolean Implements FileEdiWindow.Close
        MyBase.Close()
        Return True
    End Function

    ''' <summary>
    ''' The project uses this code to remove the window from its collection when the window closes.
    ''' </summary>
    Public ReadOnly Property FileCode As String Implements FileEdiWindow.FileCode
        Get
            Return "LP"
        End Get
    End Property

    Public ReadOnly Property FileHeaderText As String Implements FileEdiWindow.FileHeaderText
        Get
            Return "索引 - 定稿章节"
        End Get
    End Property

    ''' <summary>
    ''' There is no file of its own because all edits go straight into the project's publish
    ''' element.
    ''' </summary>
    Public ReadOnly Property FilePath As String Implements FileEdiWindow.FilePath
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Always true, since no unsaved state is ever kept in this window.
    ''' </summary>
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
    ''' Shows the window if it is not loaded yet, restores it from minimized, then brings it to the
    ''' front; any exception is swallowed.
    ''' </summary>
    Public Sub TryAct() Implements FileEdiWindow.TryAct
        Try
            If Not IsLoad Then
                Show()
            End If
            If WindowState = Windows.WindowState.Minimized Then  '检查窗口状态
                ' Restoring to Maximized also raises StateChanged, which then switches FullScreen
                ' on.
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

    ''' <summary>
    ''' The setter compares against this field, so assigning the current value again leaves the
    ''' window style untouched.
    ''' </summary>
    Private _FullScreen As Boolean
    ''' <summary>
    ''' 窗口进入、退出全屏
    ''' </summary>
    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            If _FullScreen <> value Then
                _FullScreen = value
                If value Then
                    ' The window is taken out of Maximized first so that maximizing happens again
                    ' after the style has become None and the size reflects the borderless window.
                    If WindowState = Windows.WindowState.Maximized Then
                        WindowState = Windows.WindowState.Normal
                    End If
                    Me.WindowStyle = Windows.WindowStyle.None
                    Me.ResizeMode = Windows.ResizeMode.NoResize
                    WindowState = Windows.WindowState.Maximized
                Else
                    Me.WindowStyle = Windows.WindowStyle.SingleBorderWindow
                    Me.ResizeMode = Windows.ResizeMode.CanResizeWithGrip
                    WindowState = Windows.WindowState.Normal
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' 状态改变事件
    ''' </summary>
    Private Sub PublishList_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        ' Any maximize, including from the title bar, becomes full screen when the setting is on.
        ' The FullScreen setter stores _FullScreen before changing WindowState, so the
        ' StateChanged events it causes see FullScreen already true and do not recurse.
        If Me.WindowState = Windows.WindowState.Maximized Then
            If Not FullScreen Then
                If My.Settings.MainWindowFullScreen Then
                    FullScreen = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This is the project's publish root itself, not a copy made here; every add, move or delete
    ''' below changes the project data in place.
    ''' </summary>
    Dim XESources As XElement '源数据
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Me.FullScreen = My.Settings.MainWindowFullScreen
        XESources = My.Application.Project.PublishXESources
        DataContext = XESources
        ' With no volumes the index is -1, which leaves nothing selected.
        VolumeListBox.SelectedIndex = XESources.Elements.Count - 1   '默认选择最后一个（最新添加的）卷
        '设置窗口字体
        My.Application.SetFont(Me)
    End Sub

    ''' <summary>
    ''' Set on the first Closing in full screen so that the second Closing, raised by the timer,
    ''' really closes.
    ''' </summary>
    Private _ClosingAnimationEnabled As Boolean = False   '标记是否已发动关闭动画
    ''' <summary>
    ''' In full screen the first pass fades MainGrid out over 0.3 s, cancels the close and starts a
    ''' 300 ms timer. The timer's Close re-enters here with the flag set, stops the timer and falls
    ''' through to the removal. Outside full screen the removal happens at once.
    ''' </summary>
    Private Sub Window_Closing_1(sender As Object, e As CancelEventArgs)
        If FullScreen Then
            If Not _ClosingAnimationEnabled Then
                _ClosingAnimationEnabled = True
                MainGrid.BeginAnimation(OpacityProperty, New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3))))
                e.Cancel = True
                '创建计时器
                If IsNothing(CloseingTimer) Then
                    CloseingTimer = New Timers.Timer
                    ' Matches the 0.3 s fade, so the window closes right after it ends.
                    CloseingTimer.Interval = 300
                End If
                CloseingTimer.Start()
                Exit Sub
            Else '再次进入时
                ' The timer repeats by default, so it is stopped here or it would call Close
                ' again.
                CloseingTimer.Stop()
            End If
        End If
        '真正关闭
        My.Application.Project.RemoveWindowFromCollection(FileCode)
    End Sub

    Private WithEvents CloseingTimer As System.Timers.Timer
    Private Sub CloseingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles CloseingTimer.Elapsed
        ' System.Timers.Timer raises Elapsed off the UI thread, so Close is marshalled through the
        ' Dispatcher.
        Me.Dispatcher.Invoke(Sub() MyBase.Close())
    End Sub

    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Right-clicks on a TextBox are left to it; anywhere else they toggle the toolbar.
        If TypeOf e.Source Is TextBox Then

        Else
            MainMenuShow = Not MainMenuShow
        End If
    End Sub

#Region "主工具栏显隐"
    Private _MainMenuShow As Boolean
    ''' <summary>
    ''' The setter always starts an animation, even for an unchanged value: Height goes to 50 or 0
    ''' over 0.3 s and holds there.
    ''' </summary>
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(value As Boolean)
            If value Then
                MainMenu.BeginAnimation(HeightProperty, New DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.3))))
            Else
                MainMenu.BeginAnimation(HeightProperty, New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3))))
            End If
            _MainMenuShow = value
        End Set
    End Property
#End Region

#Region "主工具按钮"
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        FullScreen = Not FullScreen
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        Me.Close(SaveState.NoSave)
    End Sub
#End Region

#Region "菜单显隐"
    Private Sub MainMenu_MouseEnter_1(sender As Object, e As Input.MouseEventArgs)
        If Not MainMenuShow Then
            MainMenuShow = True
        End If
    End Sub
    Private Sub MainMenu_MouseLeave_1(sender As Object, e As Input.MouseEventArgs)
        If MainMenuShow Then
            MainMenuShow = False
        End If
    End Sub
#End Region

#Region "卷移动"
    ''' <summary>
    ''' The name uses the new count. For example, 12 volumes give 13 and "第十三卷"; beyond 100 a fixed
    ''' name is used. An empty volume needs no renumbering.
    ''' </summary>
    Private Sub AddVolumeButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim count = XESources.Elements.Count + 1
        Dim name As String
        If count > 100 Then
            name = "新加卷"
        Else
            name = GetChinessNumberName(count)
        End If
        Dim V = New XElement(Namespaces.publish_Namespace.GetName("Volume"), New XAttribute("Name", name)) '卷Xml
        XESources.Add(V)
        VolumeListBox.SelectedIndex = XESources.Elements.Count - 1
    End Sub

    ''' <summary>
    ''' After V is removed, index LOC-1 among the remaining elements is its former previous sibling.
    ''' For example, a volume at index 2 is inserted before the element now at 1 and lands at 1.
    ''' This relies on the list order matching XESources.Elements.
    ''' </summary>
    Private Sub UPVolumeButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim LOC = VolumeListBox.SelectedIndex
        If LOC > 0 Then
            Dim V As XElement = VolumeListBox.SelectedItem
            LOC = LOC - 1
            V.Remove()
            XESources.Elements.ElementAt(LOC).AddBeforeSelf(V)
            ' Numbering across the book follows the new volume order.
            ReChapterNumber(V)
            VolumeListBox.SelectedItem = V
        End If
    End Sub

    Private Sub DownVolumeButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim LOC = VolumeListBox.SelectedIndex
        If LOC <> -1 And LOC < VolumeListBox.Items.Count - 1 Then
            Dim V As XElement = VolumeListBox.SelectedItem
            ' The neighbour is fetched before the removal, while index LOC+1 still points at it.
            Dim nextVolume = XESources.Elements.ElementAt(LOC + 1)
            V.Remove()
            nextVolume.AddAfterSelf(V)
            ReChapterNumber(V)
            VolumeListBox.SelectedItem = V
        End If
    End Sub

    Private Sub DelVolumeButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim V As XElement = VolumeListBox.SelectedItem
        If Not IsNothing(V) Then
            ' Only empty volumes may be deleted, so removing one never changes any chapter number.
            If V.HasElements Then
                DialoadFunction.MsgBox("不允许删除非空卷！", False, False)
            Else
                V.Remove()
            End If
        End If
    End Sub
#End Region

#Region "章节移动"
    Private Sub DelChapterButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim C As XElement = ChapterListbox.SelectedItem
        If IsNothing(C) Then
            Exit Sub
        End If
        ' The prompt shows the converted chapter number followed by the title.
        If DialoadFunction.MsgBox("确实要删除 " & ChapterIntegerToStringConversion.Converting(C.@Nu) & C.@Titel & " 吗？", True, False) Then
            C.Remove()
            ReChapterNumber(VolumeListBox.SelectedItem) '修复章节号
        End If
    End Sub

    Private Sub DownChapterButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim vEle As XElement = VolumeListBox.SelectedItem
        Dim LOC = ChapterListbox.SelectedIndex
        ' Mirrors the volume move, within the selected volume's chapters.
        If LOC <> -1 And LOC < ChapterListbox.Items.Count - 1 Then
            Dim CE As XElement = ChapterListbox.SelectedItem
            Dim nextChapter = vEle.Elements.ElementAt(LOC + 1)
            CE.Remove()
            nextChapter.AddAfterSelf(CE)
            ReChapterNumber(vEle)
            ChapterListbox.SelectedItem = CE
        End If
    End Sub

    Private Sub UPChapterButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim vEle As XElement = VolumeListBox.SelectedItem
        Dim LOC = ChapterListbox.SelectedIndex
        If LOC > 0 Then
            Dim chapter As XElement = ChapterListbox.SelectedItem
            LOC = LOC - 1
            chapter.Remove()
            vEle.Elements.ElementAt(LOC).AddBeforeSelf(chapter)
            ReChapterNumber(vEle)
            ChapterListbox.SelectedItem = chapter
        End If
    End Sub

    Private Sub AddChapterButton_Click_1(sender As Object, e As RoutedEventArgs)
        ' The number is 0 when AutoChapter is off, and the volume's count + 1 with per-volume
        ' numbering. With book-wide numbering and the last volume selected it is the book's total
        ' + 1, so 30 chapters give 31. In an earlier volume it stays 0 and everything is
        ' renumbered after insertion, because later volumes shift.
        Dim C As XElement, ChaperNumber As Integer = 0, ReChaperNumber_All = False '标记是否需重建章节索引号
        Dim V As XElement = VolumeListBox.SelectedItem
        If IsNothing(V) Then
            Exit Sub
        End If
        If My.Application.Project.AutoChapter Then
            If My.Application.Project.VolumeChapter Then
                ChaperNumber = V.Elements.Count + 1
            Else
                If VolumeListBox.SelectedIndex = VolumeListBox.Items.Count - 1 Then
                    ChaperNumber = XESources.Descendants(XName.Get("Chapter", "http://www.author.com/publish")).Count + 1
                Else
                    ReChaperNumber_All = True
                End If
            End If
        Else
            ChaperNumber = 0
        End If
        ' maxid is raised and stored before the chapter is built, so ids keep increasing even
        ' after deletions; Button_Click_4 opens editors by this id.
        Dim maxid As Integer = CInt(XESources.@maxid) + 1 '找到当前最大id值
        XESources.@maxid = CStr(maxid) '设置最大id值
        C = New XElement(Namespaces.publish_Namespace.GetName("Chapter"), New XAttribute("id", maxid), New XAttribute("Nu", ChaperNumber),
                         New XAttribute("Titel", ""), New XAttribute("Publish", False), New XAttribute("Count", 0))
        V.Add(C)
        If ReChaperNumber_All Then  '需重建章节索引号
            ReChapterNumber(Nothing) '修复章节号
        End If
        ' The new chapter is the volume's last element, so this selects it.
        ChapterListbox.SelectedIndex = V.Elements.Count - 1
    End Sub

    Private Sub RenameVolumeButton_Click_1(sender As Object, e As RoutedEventArgs)
        Dim V As XElement = VolumeListBox.SelectedItem
        If Not IsNothing(V) Then
            Dim tn As String = DialoadFunction.InputBox("请输入新的卷标题", V.@Name.ToString, 10)
            ' An empty answer keeps the old name.
            If tn <> "" Then
                V.@Name = tn
            End If
        End If
    End Sub

#End Region

#Region "发布章变更"
    ''' <summary>
    ''' A publish mark is written straight away for the volume's first chapter or its first
    ''' unpublished chapter. A later chapter, while earlier ones remain unpublished, needs
    ''' confirmation; declining rereads the attribute so the toggle reverts.
    ''' </summary>
    Private Sub ToggleButton_Checked_1(sender As Object, e As RoutedEventArgs)
        Dim TB As Primitives.ToggleButton = sender
        Dim checkedChapter = CType(TB.DataContext, XElement)
        ' Loading a chapter that is already published checks the toggle too; nothing is asked or
        ' written then.
        If CBool(checkedChapter.@Publish) Then Exit Sub
        Dim volume As XElement = VolumeListBox.SelectedItem
        If (volume.Elements.First.Equals(checkedChapter)) Then   '如果是第一章则正常更新
            TB.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateSource()
        Else  '不是第一章
            Dim firstUnpublished As XElement = Nothing
            For Each C In volume.Elements
                If Not CBool(C.@Publish) Then
                    firstUnpublished = C
                    Exit For
                End If
            Next
            ' If no unpublished chapter is found, the toggle is just resynchronized from the data.
            If IsNothing(firstUnpublished) Then  '没找到上一章
                TB.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateTarget()
                Exit Sub
            Else  '找到上一章
                If Not checkedChapter.Equals(firstUnpublished) Then  '当前不是第一个未发布的章节
                    If DialoadFunction.MsgBox("在您所选章节之前仍有章节未标记发布，是否标记当前所选章节？", True, True) Then
                        TB.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateSource()
                    Else
                        TB.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateTarget()
                    End If
                Else   '是最前一个（第二个）则正常
                    TB.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateSource()
                End If
            End If
        End If
        ' On every path that reaches here, the toggle is refreshed from the stored Publish value.
        TB.GetBindingExpression(Primitives.ToggleButton.IsCheckedProperty).UpdateTarget() '恢复状态
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        Dim c As XElement = CType(sender, Button).DataContext
        If Not IsNothing(c) Then
            ' The editor key is "FP" plus the chapter id; id 7 gives "FP7".
            My.Application.Project.OpenEditWindow("FP" & c.@id.ToString).TryAct()
        End If
    End Sub

#End Region

#Region "重现排序"
    ''' <summary>
    ''' 重新排序 - V表示重新排序的卷，如果是空表示全部，无论如何均会遍历所有卷，只是范围缩小
    ''' </summary>
    Private Sub ReChapterNumber(V As XElement)
        ' When AutoChapter is off nothing is renumbered. Per-volume numbering handles V, or every
        ' volume when V is Nothing; otherwise the whole book is renumbered whatever V is.
        If My.Application.Project.AutoChapter Then
            If My.Application.Project.VolumeChapter Then
                If Not IsNothing(V) Then
                    ReChapterNumber_VolumeOnly(V) '仅维护特定卷
                Else
                    For Each v1 In XESources.Elements
                        ReChapterNumber_VolumeOnly(v1) ''维护所有卷
                    Next
                End If
            Else
                ReChapterNumber_AllVolume() '全部维护
            End If
        End If
    End Sub

    ''' <summary>
    ''' 重建单卷章节号
    ''' </summary>
    Private Sub ReChapterNumber_VolumeOnly(V As XElement)
        ' Chapters are numbered 1..n in document order within this volume only; three chapters get
        ' 1, 2 and 3.
        Dim Countr As Integer = 0
        For Each C In V.Elements
            Countr = Countr + 1
            C.@Nu = Countr
        Next

    End Sub

    ''' <summary>
    ''' 重建所有章节号
    ''' </summary>
    Private Sub ReChapterNumber_AllVolume()
        ' Descendants walks the volumes in order. With 2 chapters in the first volume and 3 in the
        ' second, the second volume's chapters get 3, 4 and 5, so volume order drives the numbers.
        Dim Countr As Integer = 0
        For Each C In XESources.Descendants(XName.Get("Chapter", "http://www.author.com/publish"))
            Countr = Countr + 1
            C.@Nu = Countr
        Next
    End Sub

#End Region

#Region "卷名转汉字"
    Private Function GetChinessNumberName(i As Integer) As String
        Dim arr = New String(9) {"零", "一", "二", "三", "四", "五", "六", "七", "八", "九"}
        Dim result As String = "", digit As Double
        If i > 100 Then  '不支持超过99的卷章节命名方法
            Return ""
        ElseIf i = 100 Then
            Return "第一百卷"
        End If
        If i < 0 Then Throw New Exception("系统出错！")
        ' Tens and units are built separately. For 23, floor gives 2 ("二十") and the units give
        ' "三", so the result is "第二十三卷". For 10 only "十" is written, because a zero unit is
        ' skipped, giving "第十卷"; 15 gives "第十五卷".
        digit = Math.Floor(i / 10)
        If digit >= 2 Then
            result = result + arr(digit) + "十"
        ElseIf digit = 1 Then
            result += "十"
        End If
        digit = i Mod 10
        If digit > 0 Then
            result = result + arr(digit)
        End If
        result = "第" & result & "卷"
        Return result
    End Function

#End Region

#Region "章节导出"
    ''' <summary>
    ''' 导出所选卷的章节
    ''' </summary>
    Private Sub Button_Click_5(sender As Object, e As RoutedEventArgs)
        Dim V = VolumeListBox.SelectedItem

        If IsNothing(V) Then
            Exit Sub
        End If

        Dim FilePath = DialoadFunction.GetRtfSavePath()
        ' An empty path means no file was chosen, so nothing is exported.
        If FilePath = "" Then
            Exit Sub
        End If
        '其他保存部分
        Dim myRtf = New asynchronousRTFS(RTFType.VolumeChapter, V)
        myRtf.StartSave(FilePath)
    End Sub
    ''' <summary>
    ''' 导出所有定稿章节
    ''' </summary>
    Private Sub Button_Click_6(sender As Object, e As RoutedEventArgs)
        If IsNothing(XESources) Then
            Exit Sub
        End If
        Dim FilePath = DialoadFunction.GetRtfSavePath()
        If FilePath = "" Then
            Exit Sub
        End If
        '其他保存部分
        Dim myRtf = New asynchronousRTFS(RTFType.PublishChapter, XESources)
        myRtf.StartSave(FilePath)
    End Sub

#End Region
End Class
