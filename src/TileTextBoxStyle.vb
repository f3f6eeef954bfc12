Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Xml.Linq

''' <summary> TileTextboxStyle: These are the designable properties of a style textbox </summary>
Public Class TileTextBoxStyle
	Implements INotifyPropertyChanged

#Region "Properties to Bind in XAML to the XML resource File"
	''' <summary>
	''' These fields are set only in Reload. Each _Brush getter wraps the current value in a new
	''' SolidColorBrush on every read.
	''' </summary>
	Private _TileTextboxBackground, _TileTextboxSelectBrush, _TileTextboxForeground, _TileTextboxBorderBrush As Color

    ''' <summary> A Background Color for a style textbox </summary>
    Public ReadOnly Property TileTextboxBackground As Color
		Get
			Return _TileTextboxBackground
		End Get
	End Property
    ''' <summary> A Background Color for a selected style textbox </summary>
    Public ReadOnly Property TileTextboxSelectBrush As Color
		Get
			Return _TileTextboxSelectBrush
		End Get
	End Property
    ''' <summary> A ForeGround Color for a style textbox </summary>
    Public ReadOnly Property TileTextboxForeground As Color
		Get
			Return _TileTextboxForeground
		End Get
	End Property
    ''' <summary> A Bordercolor for a style textbox </summary>
    Public ReadOnly Property TileTextboxBorderBrush As Color
		Get
			Return _TileTextboxBorderBrush
		End Get
	End Property
    ''' <summary> A Background Brush for a style textbox </summary>
    Public ReadOnly Property TileTextboxBackground_Brush As Brush
		Get
			Return New SolidColorBrush(_TileTextboxBackground)
		End Get
	End Property
    ''' <summary> A Background Brush for a selected in style textbox </summary>
    Public ReadOnly Property TileTextboxSelectBrush_Brush As Brush
		Get
			Return New SolidColorBrush(_TileTextboxSelectBrush)
		End Get
	End Property
    ''' <summary> A ForeGround Brush for a style textbox </summary>
    Public ReadOnly Property TileTextboxForeground_Brush As Brush
		Get
			Return New SolidColorBrush(_TileTextboxForeground)
		End Get
	End Property
    ''' <summary> A Bordercolor Brush for a style textbox </summary>
    Public ReadOnly Property TileTextboxBorderBrush_Brush As Brush
		Get
			Return New SolidColorBrush(_TileTextboxBorderBrush)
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
		' An index past the last AppColorStyle, or below zero, selects scheme 0. The same
		' TileStyle setting is used as for tiles and lists. If the resource holds no
		' AppColorStyle, ElementAt(0) throws.
		If (Resource.Elements("AppColorStyle").Count - 1) < Index Then Index = 0 Else If Index < 0 Then Index = 0
		Dim Storage = Resource.Elements("AppColorStyle").ElementAt(Index)

		' Every name below must exist in the chosen scheme and hold a colour text ColorConverter
		' accepts; otherwise this throws.
		_TileTextboxBackground = MyConvert.ConvertFromInvariantString(Storage.Elements("TileTextboxBackground").First.Value)
		_TileTextboxSelectBrush = MyConvert.ConvertFromInvariantString(Storage.Elements("TileTextboxSelectBrush").First.Value)
		_TileTextboxForeground = MyConvert.ConvertFromInvariantString(Storage.Elements("TileTextboxForeground").First.Value)
		_TileTextboxBorderBrush = MyConvert.ConvertFromInvariantString(Storage.Elements("TileTextboxBorderBrush").First.Value)

	End Sub

    ''' <summary> Executing reload and Fire the property changed event to update an aktiv style </summary>
    Friend Sub StyleChanged()
		' Reload runs before any event is raised, so handlers read the new values.
		Reload()
		' Each name must match its property exactly. The Color and _Brush forms are both raised
		' because each is bound on its own.
		OnPropertyChanged("TileTextboxBackground")
		OnPropertyChanged("TileTextboxBackground_Brush")
		OnPropertyChanged("TileTextboxSelectBrush")
		OnPropertyChanged("TileTextboxSelectBrush_Brush")
		OnPropertyChanged("TileTextboxForeground")
		OnPropertyChanged("TileTextboxForeground_Brush")
		OnPropertyChanged("TileTextboxBorderBrush")
		OnPropertyChanged("TileTextboxBorderBrush_Brush")
	End Sub

#Region "PropertyChanged"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Private Sub OnPropertyChanged(s As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(s))
	End Sub
#End Region

End Class
