Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Input

Public Class StoryEditWindowReadOnlyTextShow
    ''' <summary>
    ''' The transparent background makes the whole grid hit-testable, so a right-click anywhere
    ''' toggles the menu.
    ''' </summary>
    Private Sub Grid_MouseRightButtonUp_1(sender As Object, e As MouseButtonEventArgs)
        MainMenuShow = Not MainMenuShow
    End Sub

    Private _MainMenuShow As Boolean
    Private Property MainMenuShow As Boolean
        Get
            Return _MainMenuShow
        End Get
        Set(ByVal value As Boolean)
            ' Height animates to 50 or 0 over 0.3 seconds and holds there, overriding the
            ' Height="0" set in XAML.
            If value Then
                Dim Taime As New Duration(TimeSpan.FromSeconds(0.3))
                Dim Any As New DoubleAnimation(50, Taime)
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, Any)
            Else
                Dim Táime As New Duration(TimeSpan.FromSeconds(0.3))
                Dim Anim As New DoubleAnimation(0, Táime)
                MainMenu.BeginAnimation(FrameworkElement.HeightProperty, Anim)
            End If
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
