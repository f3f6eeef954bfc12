' Both classes load a set of colors from an XML resource, pick one AppColorStyle element by an
' index kept in user settings, and expose each color two ways: as a Color and as a newly built
' SolidColorBrush for WPF binding. The constructor runs Reload once, so values are ready before
' anything binds. StyleChanged runs Reload again and then raises PropertyChanged for every color
' and brush property, so bound controls read the new palette. The list class uses the
' BackgroundStyle resource and setting. The tile class uses the ColorStyle resource and the
' TileStyle setting.
Imports System.Xml.Linq
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Controls
''' <summary>
''' Holds the colors for list items in three states (normal, selected, mouse-over), each with a
''' background and a foreground.
''' </summary>
Public Class NormalListStyle
    Implements INotifyPropertyChanged
#Region "--- Fields ---"
    ''' <summary>
    ''' Only Reload writes these six fields; the property getters only read them, so values change
    ''' only when the palette is reloaded.
    ''' </summary>
    Private _ListItemBackground As Color
    Private _ListItemSelectBackground As Color
    Private _ListItemMouseOverBackground As Color
    Private _ListItemForeGround As Color
    Private _ListItemSelectForeground As Color
    Private _ListItemMouseOverForeground As Color
#End Region
    ''' <summary>
    ''' Loading here means every property has a value before the first binding reads it. Any
    ''' exception from Reload (bad XML, missing element, unparsable color) leaves this constructor
    ''' uncaught.
    ''' </summary>
    Public Sub New()
        Reload()
    End Sub
#Region "--- Functions ---"

    ''' <summary>
    ''' Parses the resource text again and reads the setting again on every call, so a changed
    ''' setting takes effect on the next Reload. It picks one AppColorStyle child of the root by
    ''' position and converts six of its named child elements' text into colors.
    ''' </summary>
    Friend Sub Reload()
        Dim MyBackgroundStyle As XElement = XElement.Parse(My.Resources.BackgroundStyle)
        Dim Converter As New ColorConverter
        ' The setting is a zero-based position among the AppColorStyle elements, not a name or id.
        Dim CurrentStyle As Integer = My.Settings.BackgroundStyle
        ' Elements returns a lazy sequence, so Count and each later ElementAt call walk the root's
        ' children again.
        Dim Style As IEnumerable(Of XElement) = MyBackgroundStyle.Elements("AppColorStyle")
        ' An index past the last element falls back to 0, and so does a negative one. With three
        ' styles, a setting of 5 gives 2 < 5, so index 0 is used; a setting of 2 gives 2 < 2 false
        ' and is not negative, so it stays 2. With no AppColorStyle elements at all, Count - 1 is
        ' -1, the index becomes 0, and ElementAt throws.
        If Style.Count - 1 < CurrentStyle Then
            CurrentStyle = 0
        Else
            If CurrentStyle < 0 Then
                CurrentStyle = 0
            End If
        End If

        ' Each line takes the first child with the given name and parses its text with the
        ' invariant culture. First throws if the child is missing, and the converter throws if the
        ' text is not a color. The Object it returns is converted to Color on assignment.
        _ListItemBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("ListItemBackground").First.Value)
        _ListItemSelectBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("ListItemSelectBackground").First.Value)
        _ListItemMouseOverBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("ListItemMouseOverBackground").First.Value)
        _ListItemForeGround = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("ListItemForeGround").First.Value)
        _ListItemSelectForeground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("ListItemSelectForeground").First.Value)
        _ListItemMouseOverForeground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("ListItemMouseOverForeground").First.Value)
    End Sub
#End Region
#Region "--- Properties ---"
    Public ReadOnly Property ListItemBackground As Color
        Get
            Return _ListItemBackground
        End Get
    End Property
    Public ReadOnly Property ListItemSelectBackground As Color
        Get
            Return _ListItemSelectBackground
        End Get
    End Property
    Public ReadOnly Property ListItemMouseOverBackground As Color
        Get
            Return _ListItemMouseOverBackground
        End Get
    End Property
    Public ReadOnly Property ListItemForeGround As Color
        Get
            Return _ListItemForeGround
        End Get
    End Property
    Public ReadOnly Property ListItemSelectForeground As Color
        Get
            Return _ListItemSelectForeground
        End Get
    End Property
    Public ReadOnly Property ListItemMouseOverForeground As Color
        Get
            Return _ListItemMouseOverForeground
        End Get
    End Property
#End Region

#Region "-- Binding Style --"
    ''' <summary>
    ''' Each read builds a new brush from the current field, so a binding gets a brush matching the
    ''' latest Reload once it re-reads the property. Callers never share one brush instance.
    ''' </summary>
    Public ReadOnly Property ListItemBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_ListItemBackground)
        End Get
    End Property
    Public ReadOnly Property ListItemSelectBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_ListItemSelectBackground)
        End Get
    End Property
    Public ReadOnly Property ListItemMouseOverBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_ListItemMouseOverBackground)
        End Get
    End Property
    Public ReadOnly Property ListItemForeGround_Brush As Brush
        Get
            Return New SolidColorBrush(_ListItemForeGround)
        End Get
    End Property
    Public ReadOnly Property ListItemSelectForeground_Brush As Brush
        Get
            Return New SolidColorBrush(_ListItemSelectForeground)
        End Get
    End Property
    Public ReadOnly Property ListItemMouseOverForeground_Brush As Brush
        Get
            Return New SolidColorBrush(_ListItemMouseOverForeground)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Reload must run before the notifications, so handlers that read the properties during
    ''' PropertyChanged see the new colors. Both the Color and the _Brush name are raised for each
    ''' color, because bindings to either form must refresh.
    ''' </summary>
    Friend Sub StyleChanged()
        Reload()
        ' The strings must match the property names exactly, including the capital G in
        ' ForeGround, or bindings on that property will not update.
        OnPropertyChanged("ListItemBackground")
        OnPropertyChanged("ListItemBackground_Brush")

        OnPropertyChanged("ListItemSelectBackground")
        OnPropertyChanged("ListItemSelectBackground_Brush")

        OnPropertyChanged("ListItemMouseOverBackground")
        OnPropertyChanged("ListItemMouseOverBackground_Brush")

        OnPropertyChanged("ListItemForeGround")
        OnPropertyChanged("ListItemForeGround_Brush")

        OnPropertyChanged("ListItemSelectForeground")
        OnPropertyChanged("ListItemSelectForeground_Brush")

        OnPropertyChanged("ListItemMouseOverForeground")
        OnPropertyChanged("ListItemMouseOverForeground_Brush")

    End Sub

#Region "INotifyPropertyChanged Members"

    ''' <summary>
    ''' Raises the event with only the property name. When nothing is subscribed, RaiseEvent does
    ''' nothing.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal s As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(s))
    End Sub

    ''' <summary>
    ''' Bindings that watch this object subscribe here; only StyleChanged triggers it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region


End Class
''' <summary>
''' Holds the colors for a tile control in four states (normal, mouse-over, pressed, disabled). Each
''' state has a background, a foreground and a border color. It uses the same load-and-notify scheme
''' as the list style.
''' </summary>
Public Class TileControlStyle
    Implements INotifyPropertyChanged
#Region "--- Fields ---"

    ''' <summary>
    ''' The twelve fields are four states times three parts. Only Reload writes them.
    ''' </summary>
    Private _TCNormalBackground As Color
    Private _TCNormalForeground As Color
    Private _TCNormalBorderBrush As Color
    Private _TCMouseoverBackground As Color
    Private _TCMouseoverForeground As Color
    Private _TCMouseoverBorderBrush As Color
    Private _TCPressBackground As Color
    Private _TCPressForeground As Color
    Private _TCPressBorderBrush As Color
    Private _TCDisableBackground As Color
    Private _TCDisableForeground As Color
    Private _TCDisableBorderBrush As Color
#End Region
    ''' <summary>
    ''' Fills all twelve colors at once, so bindings never see unset values; a failure in Reload
    ''' propagates out of New.
    ''' </summary>
    Public Sub New()
        Reload()
    End Sub
#Region "--- Functions ---"
    ''' <summary>
    ''' Same steps as the list style's Reload, but it reads the ColorStyle resource and the
    ''' TileStyle setting. It expects twelve named children under the chosen AppColorStyle element.
    ''' </summary>
    Friend Sub Reload()
        Dim MyColorStyle As XElement = XElement.Parse(My.Resources.ColorStyle)
        Dim Converter As New ColorConverter
        Dim CurrentStyle As Integer = My.Settings.TileStyle
        Dim Style As IEnumerable(Of XElement) = MyColorStyle.Elements("AppColorStyle")
        ' The same bounds rule as the list style applies: with four styles, a TileStyle of 4 gives
        ' 3 < 4, so style 0 is used, and a TileStyle of -1 also becomes 0.
        If Style.Count - 1 < CurrentStyle Then
            CurrentStyle = 0
        Else
            If CurrentStyle < 0 Then
                CurrentStyle = 0
            End If
        End If

        ' The element names double as the field names. Adding a color means adding a field, a line
        ' here, both properties and both notifications in StyleChanged.
        _TCNormalBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCNormalBackground").First.Value)
        _TCNormalForeground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCNormalForeground").First.Value)
        _TCNormalBorderBrush = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCNormalBorderBrush").First.Value)
        _TCMouseoverBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCMouseoverBackground").First.Value)
        _TCMouseoverForeground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCMouseoverForeground").First.Value)
        _TCMouseoverBorderBrush = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCMouseoverBorderBrush").First.Value)
        _TCPressBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCPressBackground").First.Value)
        _TCPressForeground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCPressForeground").First.Value)
        _TCPressBorderBrush = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCPressBorderBrush").First.Value)
        _TCDisableBackground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCDisableBackground").First.Value)
        _TCDisableForeground = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCDisableForeground").First.Value)
        _TCDisableBorderBrush = Converter.ConvertFromInvariantString(Style.ElementAt(CurrentStyle).Elements("TCDisableBorderBrush").First.Value)
    End Sub
#End Region
#Region "--- Properties ---"
    Public ReadOnly Property TCNormalBackground As Color
        Get
            Return _TCNormalBackground
        End Get
    End Property
    Public ReadOnly Property TCNormalForeground As Color
        Get
            Return _TCNormalForeground
        End Get
    End Property
    Public ReadOnly Property TCNormalBorderBrush As Color
        Get
            Return _TCNormalBorderBrush
        End Get
    End Property
    Public ReadOnly Property TCMouseoverBackground As Color
        Get
            Return _TCMouseoverBackground
        End Get
    End Property
    Public ReadOnly Property TCMouseoverForeground As Color
        Get
            Return _TCMouseoverForeground
        End Get
    End Property
    Public ReadOnly Property TCMouseoverBorderBrush As Color
        Get
            Return _TCMouseoverBorderBrush
        End Get
    End Property
    Public ReadOnly Property TCPressBackground As Color
        Get
            Return _TCPressBackground
        End Get
    End Property
    Public ReadOnly Property TCPressForeground As Color
        Get
            Return _TCPressForeground
        End Get
    End Property
    Public ReadOnly Property TCPressBorderBrush As Color
        Get
            Return _TCPressBorderBrush
        End Get
    End Property
    Public ReadOnly Property TCDisableBackground As Color
        Get
            Return _TCDisableBackground
        End Get
    End Property
    Public ReadOnly Property TCDisableForeground As Color
        Get
            Return _TCDisableForeground
        End Get
    End Property
    Public ReadOnly Property TCDisableBorderBrush As Color
        Get
            Return _TCDisableBorderBrush
        End Get
    End Property
#End Region

#Region "-- Binding Style --"
    ''' <summary>
    ''' As in the list style, each getter returns a fresh SolidColorBrush built from the field's
    ''' current color.
    ''' </summary>
    Public ReadOnly Property TCNormalBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCNormalBackground)
        End Get
    End Property
    Public ReadOnly Property TCNormalForeground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCNormalForeground)
        End Get
    End Property
    Public ReadOnly Property TCNormalBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(_TCNormalBorderBrush)
        End Get
    End Property
    Public ReadOnly Property TCMouseoverBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCMouseoverBackground)
        End Get
    End Property
    Public ReadOnly Property TCMouseoverForeground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCMouseoverForeground)
        End Get
    End Property
    Public ReadOnly Property TCMouseoverBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(_TCMouseoverBorderBrush)
        End Get
    End Property
    Public ReadOnly Property TCPressBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCPressBackground)
        End Get
    End Property
    Public ReadOnly Property TCPressForeground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCPressForeground)
        End Get
    End Property
    Public ReadOnly Property TCPressBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(_TCPressBorderBrush)
        End Get
    End Property
    Public ReadOnly Property TCDisableBackground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCDisableBackground)
        End Get
    End Property
    Public ReadOnly Property TCDisableForeground_Brush As Brush
        Get
            Return New SolidColorBrush(_TCDisableForeground)
        End Get
    End Property
    Public ReadOnly Property TCDisableBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(_TCDisableBorderBrush)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Reloads first, then raises the Color name and the _Brush name for all twelve colors, so
    ''' every tile binding re-reads its value.
    ''' </summary>
    Friend Sub StyleChanged()
        Reload()
        OnPropertyChanged("TCNormalBackground")
        OnPropertyChanged("TCNormalBackground_Brush")

        OnPropertyChanged("TCNormalForeground")
        OnPropertyChanged("TCNormalForeground_Brush")

        OnPropertyChanged("TCNormalBorderBrush")
        OnPropertyChanged("TCNormalBorderBrush_Brush")

        OnPropertyChanged("TCMouseoverBackground")
        OnPropertyChanged("TCMouseoverBackground_Brush")

        OnPropertyChanged("TCMouseoverForeground")
        OnPropertyChanged("TCMouseoverForeground_Brush")

        OnPropertyChanged("TCMouseoverBorderBrush")
        OnPropertyChanged("TCMouseoverBorderBrush_Brush")

        OnPropertyChanged("TCPressBackground")
        OnPropertyChanged("TCPressBackground_Brush")

        OnPropertyChanged("TCPressForeground")
        OnPropertyChanged("TCPressForeground_Brush")

        OnPropertyChanged("TCPressBorderBrush")
        OnPropertyChanged("TCPressBorderBrush_Brush")

        OnPropertyChanged("TCDisableBackground")
        OnPropertyChanged("TCDisableBackground_Brush")

        OnPropertyChanged("TCDisableForeground")
        OnPropertyChanged("TCDisableForeground_Brush")

        OnPropertyChanged("TCDisableBorderBrush")
        OnPropertyChanged("TCDisableBorderBrush_Brush")

    End Sub

#Region "INotifyPropertyChanged Members"

    ''' <summary>
    ''' Wraps the name in event args and raises PropertyChanged with this object as sender.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal s As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(s))
    End Sub

    ''' <summary>
    ''' Handlers receive one event per property name during StyleChanged, twenty-four in all.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region


End Class
