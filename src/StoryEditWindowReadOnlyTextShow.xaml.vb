' Shows an XML element in a window titled by the caller; a right-click on the grid slides a menu
' open to height 50 or shut to 0 over 0.3 seconds.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Public Class StoryEditWindowReadOnlyTextShow
    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        MainMenuShow = Not MainMenuShow
    End Sub

    Private _MainMenuShow As Boolean
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(ByVal value As Boolean)
            If value Then
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, New DoubleAnimation(50, New Duration(TimeSpan.FromSeconds(0.3))))
            Else
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, New DoubleAnimation(0, New Duration(TimeSpan.FromSeconds(0.3))))
            End If
            ' With no From value, a toggle during an animation starts the new animation from the
            ' current height.
            _MainMenuShow = value
        End Set
    End Property

    Sub New(xe As XElement, titel As String)

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で、初期化を追加します。
        Me.DataContext = xe

        Title = titel

        My.Application.SetFont(Me)
    End Sub
End Class
