' Shows help in a horizontally scrolling view, using the same settings-driven full-screen handling
' as the other windows. The window closes itself as soon as it loses activation.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class HelpWindow
    Private _FullScreen As Boolean

    Friend Property FullScreen As Boolean
        Get
            Return _FullScreen
        End Get
        Set(value As Boolean)
            If Not _FullScreen = value Then
                If value Then
                    If WindowState = WindowState.Maximized Then WindowState = WindowState.Minimized
                    WindowStyle = WindowStyle.None
                    ResizeMode = ResizeMode.NoResize
                    WindowState = WindowState.Maximized
                Else
                    WindowStyle = WindowStyle.SingleBorderWindow
                    ResizeMode = ResizeMode.CanResizeWithGrip
                    WindowState = WindowState.Normal
                End If
                _FullScreen = value
            End If
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        FullScreen = My.Settings.MainWindowFullScreen
        My.Application.SetFont(Me)
    End Sub

    Private Sub MainStackPanel_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
        ' Delta is positive when the wheel turns away from the user, for example 120 for one
        ' notch. The horizontal offset then drops by 120 and the view scrolls left, while turning
        ' the wheel toward the user scrolls right.
        MainScrollView.ScrollToHorizontalOffset(MainScrollView.HorizontalOffset - e.Delta)
    End Sub

    Private Sub HelpWindow_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        ' Close can throw if deactivation arrives while the window is already closing. The
        ' exception is ignored.
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
