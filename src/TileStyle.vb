Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Linq

''' <summary> TileStyle : These are the designable properties of an app Tile</summary>
Public Class TileStyle
	Implements INotifyPropertyChanged

#Region "Properties to Bind in XAML to the XML resource File"

	Private _TileBackground1, _TileBackground2, _ContentTileBackground, _TileForeground, _DarkForeground As Color
    ''' <summary> A Background Color for a App Tile (Left Side) </summary>
    Public ReadOnly Property TileBackground1 As Color
		Get
			Return _TileBackground1
		End Get
	End Property
    ''' <summary> A Background Color for a App Tile (Right Side)</summary>
    Public ReadOnly Property TileBackground2 As Color
		Get
			Return _TileBackground2
		End Get
	End Property
    ''' <summary> A Background Color for a content Tile </summary>
    Public ReadOnly Property ContentTileBackground As Color
		Get
			Return _ContentTileBackground
		End Get
	End Property
    ''' <summary> A ForeGround Color for a App Tile (whole Tile) </summary>
    Public ReadOnly Property TileForeground As Color
		Get
			Return _TileForeground
		End Get
	End Property
    ''' <summary> A ForeGround Color for a selected App Tile (whole Tile)</summary>
    Public ReadOnly Property DarkForeground As Color
		Get
			Return _DarkForeground
		End Get
	End Property

	''' <summary> A Background Color for a App Tile (Collecion of Left and Right)</summary>
	Public ReadOnly Property TileBackground_LinerBrush As Brush
		Get
			' Stops are placed by offset, not by the order they are added. TileBackground2 at
			' offset 0 lands on the left edge (StartPoint x 0), and TileBackground1 at offset 1 on
			' the right edge (EndPoint x 1). Both points have y 0.5, so the gradient runs
			' horizontally; at mid-width the two colours mix half and half.
			Dim MyBrush As New LinearGradientBrush
			'Right
			MyBrush.GradientStops.Add(New GradientStop(TileBackground1, 1))
			'Left
			MyBrush.GradientStops.Add(New GradientStop(TileBackground2, 0))
			'Gradient
			MyBrush.StartPoint = New Point(0.0, 0.5)
			MyBrush.EndPoint = New Point(1, 0.5)
			' A new brush is built on every read, so bindings see new colours only when they
			' re-read it after StyleChanged.
			Return MyBrush
		End Get
	End Property
    ''' <summary> A Background Brush for a content Tile </summary>
    Public ReadOnly Property ContentTileBackground_Brush As Brush
		Get
			Return New SolidColorBrush(_ContentTileBackground)
		End Get
	End Property
    ''' <summary> A ForeGround Brush for a App Tile (whole Tile)</summary>
    Public ReadOnly Property TileForeground_Brush As Brush
		Get
			Return New SolidColorBrush(_TileForeground)
		End Get
	End Property
    ''' <summary> A ForeGround Brush for a  selected App Tiles (whole Tile)</summary>
    Public ReadOnly Property DarkForeground_Brush As Brush
		Get
			Return New SolidColorBrush(_DarkForeground)
		End Get
	End Property

#End Region

	Public Sub New()
		Reload()
	End Sub
	''' <summary> Read Colors from Resource(XML String) and Settings </summary>
	Friend Sub Reload()
		Dim Resource As XElement = XElement.Parse(My.Resources.ColorStyle)
		Dim MyConvert As New ColorConverter
		Dim Index As Integer = My.Settings.TileStyle
		' This reads the same TileStyle setting as the other style classes, so tiles, lists and
		' text boxes all pick the same scheme. An out-of-range or negative index selects scheme 0.
		If (Resource.Elements("AppColorStyle").Count - 1) < Index Then Index = 0 Else If Index < 0 Then Index = 0
		Dim Storage = Resource.Elements("AppColorStyle").ElementAt(Index)

		' A missing element or a colour text the converter rejects throws here, leaving the fields
		' read before it already changed.
		_TileBackground1 = MyConvert.ConvertFromInvariantString(Storage.Elements("TileBackground1").First.Value)
		_TileBackground2 = MyConvert.ConvertFromInvariantString(Storage.Elements("TileBackground2").First.Value)
		_ContentTileBackground = MyConvert.ConvertFromInvariantString(Storage.Elements("ContentTileBackground").First.Value)
		_TileForeground = MyConvert.ConvertFromInvariantString(Storage.Elements("TileForeground").First.Value)
		_DarkForeground = MyConvert.ConvertFromInvariantString(Storage.Elements("DarkForeground").First.Value)
	End Sub
    ''' <summary> Executing reload and Fire the property changed event to update an aktiv style </summary>
    Friend Sub StyleChanged()
		Reload()
		OnPropertyChanged("TileBackground1")
		OnPropertyChanged("TileBackground2")
		' The gradient brush is built from both background colours, so it must be raised with
		' them.
		OnPropertyChanged("TileBackground_LinerBrush")
		OnPropertyChanged("ContentTileBackground")
		OnPropertyChanged("ContentTileBackground_Brush")
		OnPropertyChanged("TileForeground")
		OnPropertyChanged("TileForeground_Brush")
		OnPropertyChanged("DarkForeground")
		OnPropertyChanged("DarkForeground_Brush")
	End Sub

#Region "PropertyChanged"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Private Sub OnPropertyChanged(s As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(s))
	End Sub
#End Region

End Class
