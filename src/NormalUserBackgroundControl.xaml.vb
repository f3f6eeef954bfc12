' The control draws a background in layers: a built-in style chosen from an XML resource, then an
' optional user color, gradient or image file taken from settings, plus a clock and three motto
' lines. ReloadBackground runs once at construction and again whenever the settings object raises
' PropertyChanged for BackgroundSettingChangedTag, and it finishes by reloading the mottos. A
' System.Timers timer first fires at the next minute boundary, then every minute, and updates the
' clock through the UI dispatcher.
Imports System.ComponentModel
Imports System.IO
Imports System.Timers
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class NormalUserBackgroundControl
    Implements IDisposable

    Private WithEvents SettingClass As MySettings
    Private WithEvents Timer As Timers.Timer
    Private _HideMotto
    Property HideMotto As Boolean
        Get
            Return _HideMotto
        End Get
        Set(value As Boolean)
            _HideMotto = value
            If value Then
                MottoAndTime.Visibility = Visibility.Hidden
            Else
                MottoAndTime.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        ReloadBackground()
        '设置第一次更新时间的计时器
        Dim startTime = DateAndTime.Now
        Timer = New Timers.Timer
        ' Delays the first tick until the next full minute, e.g. started at 12:34:45 gives (60 -
        ' 45) * 1000 = 15000 ms.
        Timer.Interval = (60 - startTime.Second) * 1000
        Timer.Start()
        Time.Text = startTime.ToString("HH:mm")
        ' Assigned last, so the PropertyChanged handler only starts receiving changes after the
        ' initial load.
        SettingClass = My.Settings
    End Sub
    '重新加载背景
    Friend Sub ReloadBackground()

        Dim backgroundSetting = My.Settings.Background
        Dim showImage As Boolean = My.Settings.ShowImg


        Dim backgrounds = XElement.Parse(My.Resources.BackgroundStyle)
        Dim styleIndex As Byte = My.Settings.BackgroundStyle
        styleIndex = If(styleIndex <> -1, styleIndex, 0)
        Dim isSolid As Boolean = True
        Dim styleElement As XElement
        Try
            ' ElementAt throws when the index is past the last style element, e.g. index 5 with
            ' three styles, and the first style is used instead.
            styleElement = backgrounds.Elements().ElementAt(styleIndex)
        Catch ex As Exception
            styleElement = backgrounds.Elements().First
        End Try
        ' The solid attribute is converted to Boolean and picks the plain or the linear base
        ' layer.
        isSolid = styleElement.@solid

        If isSolid = True Then
            BaseColorBackground.Visibility = Visibility.Visible
            BaseLinearColorBackground.Visibility = Visibility.Collapsed
        Else
            BaseLinearColorBackground.Visibility = Visibility.Visible
            BaseColorBackground.Visibility = Visibility.Collapsed
        End If

        ' Only figure values 1 to 5 select an image resource; any other value leaves source as
        ' Nothing.
        Dim figure = CInt(styleElement.@figure)
        Dim source As ImageSource = Nothing
        Select Case figure
            Case 1
                source = Me.Resources("figurepng")
            Case 2
                source = Me.Resources("grilpng")
            Case 3
                source = Me.Resources("snowpng")
            Case 4
                source = Me.Resources("leftpng")
            Case 5
                source = Me.Resources("buttpng")
        End Select
        ' Hiding the figure here still lets a user image file set source below.
        If showImage = False Then source = Nothing

        Dim cvt As New ColorConverter


        ' A setting that parses as a single color wins over the gradient and file checks.
        If cvt.IsValid(backgroundSetting) Then
            UserColorBackground.Visibility = Visibility.Visible
            UserColorBackground.Background = New SolidColorBrush(cvt.ConvertFromInvariantString(backgroundSetting))
        ElseIf backgroundSetting.Length = 18 AndAlso CStr(backgroundSetting(0)) = "#" AndAlso CStr(backgroundSetting(9)) = "#" Then
            '‘#FFFFFFFF#FFFFFFFF’这个乱码就是表示渐变，分割字符串
            Dim LeftColor = Left(backgroundSetting, 9)
            ' For "#AARRGGBB#AARRGGBB", Left takes characters 1 to 9 and Right takes 10 to 18, one
            ' color each.
            Dim RightColor = Right(backgroundSetting, 9)

            If cvt.IsValid(LeftColor) AndAlso cvt.IsValid(RightColor) Then
                UserColorBackground.Visibility = Visibility.Visible

                Dim gradient As New LinearGradientBrush

                ' Start (0,0) and end (1,1) run the gradient diagonally from top-left to
                ' bottom-right.
                gradient.StartPoint = New Point(0, 0)
                gradient.EndPoint = New Point(1, 1)
                gradient.GradientStops.Add(New GradientStop(cvt.ConvertFromInvariantString(LeftColor), 0))
                gradient.GradientStops.Add(New GradientStop(cvt.ConvertFromInvariantString(RightColor), 1))


                UserColorBackground.Background = gradient
            Else
                UserColorBackground.Visibility = Visibility.Collapsed
            End If

        Else
            ' An existing file leaves UserColorBackground as it was; only .jpg, .png or .bmp,
            ' compared in lower case, replace the figure image.
            If IO.File.Exists(backgroundSetting) Then
                Dim ExtensionName = LCase(Path.GetExtension(backgroundSetting))
                If ExtensionName = ".jpg" OrElse ExtensionName = ".png" OrElse ExtensionName = ".bmp" Then
                    source = New BitmapImage(New Uri(backgroundSetting))
                End If
            Else
                UserColorBackground.Visibility = Visibility.Collapsed
            End If

        End If

        ' The image layer collapses when neither a figure nor a user file provided a source.
        If IsNothing(source) Then
            BackgroundImage.Visibility = Visibility.Collapsed
        Else
            BackgroundImage.Visibility = Visibility.Visible
            BackgroundImage.Source = source
        End If

        ReloadMetto()

    End Sub
    Private Sub Timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Timer.Elapsed
        Dim tempTimer = CType(sender, System.Timers.Timer)
        ' After the first aligned tick the interval becomes a steady 60000 ms.
        If tempTimer.Interval <> 60 * 1000 Then tempTimer.Interval = 60 * 1000
        Try
            ' Elapsed runs off the UI thread, so the text is set through the dispatcher; any
            ' exception from Invoke is ignored.
            MottoAndTime.Dispatcher.Invoke(Sub()
                                                   Time.Text = Now.ToString("HH:mm")
                                               End Sub)
        Catch ex As Exception

        End Try

    End Sub
    Private Sub ReloadMetto()
        ' Three slots; ReadLine returns Nothing when the motto has fewer lines, and lines past the
        ' third are never read.
        Dim metto(2) As String
        Dim reader As System.IO.StringReader = New StringReader(My.Settings.motto)
        metto(0) = reader.ReadLine
        metto(1) = reader.ReadLine
        metto(2) = reader.ReadLine
        reader.Close()

        Motto1.Text = metto(0)
        Motto2.Text = metto(1)
        Motto3.Text = metto(2)
    End Sub

    Private Sub SettingClass_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles SettingClass.PropertyChanged
        ' Every other settings change is ignored; only this tag property triggers a full reload.
        If e.PropertyName = "BackgroundSettingChangedTag" Then
            ReloadBackground()
        End If
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' 要检测冗余调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Stops the minute timer and detaches the settings handler, so nothing keeps
                ' updating the disposed control.
                Timer.Dispose()
                SettingClass = Nothing
            End If
        End If
        ' The flag is set even when disposing is False, so a second call does nothing.
        Me.disposedValue = True
    End Sub

    ' 此代码添加的目的是正确实现可处置模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
