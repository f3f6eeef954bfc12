Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Xml.Linq

''' <summary> TileListStyle: These are the designable properties of a app List </summary>
Public Class TileListStyle
	Implements INotifyPropertyChanged

#Region "Properties to Bind in XAML to the XML resource File"
	''' <summary>
	''' These fields are set only in Reload. The getters never change them, so a new scheme reaches
	''' the screens only through StyleChanged.
	''' </summary>
	Private _TLItemBackground, _TLItemSelectBackground, _TLItemMouseOverBackground, _
		_TLItemForeGround, _TLItemSelectForeground, _TLItemMouseOverForeground As Color
	''' <summary>The Background for a List Item</summary>
	Public ReadOnly Property TLItemBackground As Color
		Get
			Return _TLItemBackground
		End Get
	End Property
	''' <summary>The Background for a selected List Item</summary>
	Public ReadOnly Property TLItemSelectBackground As Color
		Get
			Return _TLItemSelectBackground
		End Get
	End Property
	''' <summary>The Background for a MouseOver over  List Item</summary>
	Public ReadOnly Property TLItemMouseOverBackground As Color
		Get
			Return _TLItemMouseOverBackground
		End Get
	End Property
	''' <summary>The ForeGround for a List Item</summary>
	Public ReadOnly Property TLItemForeGround As Color
		Get
			Return _TLItemForeGround
		End Get
	End Property
	''' <summary>The ForeGround for a selected List Item</summary>
	Public ReadOnly Property TLItemSelectForeground As Color
		Get
			Return _TLItemSelectForeground
		End Get
	End Property
	''' <summary>The ForeGround for a MouseOver List Item</summary>
	Public ReadOnly Property TLItemMouseOverForeground As Color
		Get
			Return _TLItemMouseOverForeground
		End Get
	End Property
	''' <summary>Same as ColorProperty as Brush for Binding in XAML</summary>
	Public ReadOnly Property TLItemBackground_Brush As Brush
		Get
			' Each read builds a new SolidColorBrush from the current field. A bound brush
			' therefore updates only when PropertyChanged also names its _Brush property.
			Return New SolidColorBrush(_TLItemBackground)
		End Get
	End Property
	''' <summary>Same as ColorProperty as Brush for Binding in XAML</summary>
	Public ReadOnly Property TLItemSelectBackground_Brush As Brush
		Get
			Return New SolidColorBrush(_TLItemSelectBackground)
		End Get
	End Property
	''' <summary>Same as ColorProperty as Brush for Binding in XAML</summary>
	Public ReadOnly Property TLItemMouseOverBackground_Brush As Brush
		Get
			Return New SolidColorBrush(_TLItemMouseOverBackground)
		End Get
	End Property
	''' <summary>Same as ColorProperty as Brush for Binding in XAML</summary>
	Public ReadOnly Property TLItemForeGround_Brush As Brush
		Get
			Return New SolidColorBrush(_TLItemForeGround)
		End Get
	End Property
	''' <summary>Same as ColorProperty as Brush for Binding in XAML</summary>
	Public ReadOnly Property TLItemSelectForeground_Brush As Brush
		Get
			Return New SolidColorBrush(_TLItemSelectForeground)
		End Get
	End Property
	''' <summary>Same as ColorProperty as Brush for Binding in XAML</summary>
	Public ReadOnly Property TLItemMouseOverForeground_Brush As Brush
		Get
			Return New SolidColorBrush(_TLItemMouseOverForeground)
		End Get
	End Property
#End Region


	Public Sub New()
		' No PropertyChanged is raised here, because nothing can have subscribed while the
		' constructor runs.
		Reload()
	End Sub
	''' <summary> Read Colors from Resource(XML String) and Settings </summary>
	Friend Sub Reload()
		Dim Resource As XElement = XElement.Parse(My.Resources.ColorStyle)
		Dim MyConvert As New ColorConverter
		Dim Index As Integer = My.Settings.TileStyle
		' An index past the last AppColorStyle, or below zero, falls back to the first scheme.
		' With three schemes, a setting of 5 or -1 gives 0, and 2 gives 2. The resource needs at
		' least one AppColorStyle; with none, ElementAt(0) throws.
		If (Resource.Elements("AppColorStyle").Count - 1) < Index Then Index = 0 Else If Index < 0 Then Index = 0
		Dim Storage = Resource.Elements("AppColorStyle").ElementAt(Index)

		' Each name must appear in the chosen AppColorStyle, or First throws. Its text must be a
		' colour ColorConverter accepts, such as a named colour or #AARRGGBB, or the conversion
		' throws. A throw leaves the fields read before it already replaced.
		_TLItemBackground = MyConvert.ConvertFromInvariantString(Storage.Elements("TLItemBackground").First.Value)
		_TLItemSelectBackground = MyConvert.ConvertFromInvariantString(Storage.Elements("TLItemSelectBackground").First.Value)
		_TLItemMouseOverBackground = MyConvert.ConvertFromInvariantString(Storage.Elements("TLItemMouseOverBackground").First.Value)
		_TLItemForeGround = MyConvert.ConvertFromInvariantString(Storage.Elements("TLItemForeGround").First.Value)
		_TLItemSelectForeground = MyConvert.ConvertFromInvariantString(Storage.Elements("TLItemSelectForeground").First.Value)
		_TLItemMouseOverForeground = MyConvert.ConvertFromInvariantString(Storage.Elements("TLItemMouseOverForeground").First.Value)
	End Sub

	''' <summary> Executing reload and Fire the property changed event to update an aktiv style </summary>
	Friend Sub StyleChanged()
		' Reload must come first so that handlers read the new colours.
		Reload()
		' These strings must match the property names exactly. A property left out here keeps
		' showing its old value.
		OnPropertyChanged("TLItemBackground")
		OnPropertyChanged("TLItemBackground_Brush")
		OnPropertyChanged("TLItemSelectBackground")
		OnPropertyChanged("TLItemSelectBackground_Brush")
		OnPropertyChanged("TLItemMouseOverBackground")
		OnPropertyChanged("TLItemMouseOverBackground_Brush")
		OnPropertyChanged("TLItemForeGround")
		OnPropertyChanged("TLItemForeGround_Brush")
		OnPropertyChanged("TLItemSelectForeground")
		OnPropertyChanged("TLItemSelectForeground_Brush")
		OnPropertyChanged("TLItemMouseOverForeground")
		OnPropertyChanged("TLItemMouseOverForeground_Brush")
	End Sub

#Region "PropertyChanged"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Private Sub OnPropertyChanged(s As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(s))
	End Sub
#End Region

End Class
