' Three classes read colour themes from one embedded XML resource, pick a theme by the index saved
' in the BackgroundStyle setting, and convert named child elements of that theme into WPF Color
' values. Each class keeps the parsed colours in private fields and exposes them as read-only
' Color properties and as Brush properties that build a new brush on every read. The constructor
' runs Reload once, and StyleChanged runs Reload again before raising PropertyChanged for every
' property name, so bindings re-read values that are already fresh. The classes share no state:
' each parses the resource and reads the setting on its own, so each instance needs its own
' StyleChanged call after the setting changes.
Imports System.Windows.Media

''' <summary>
''' Holds the application-wide background, window and tile colours of the selected theme, and the
''' brushes built from them.
''' </summary>
Public Class BackgroundStyle
    Implements System.ComponentModel.INotifyPropertyChanged
    '顏色屬性
    Private _AppBackground As Color
    ''' <summary>
    ''' Only Reload writes these fields; the properties below and the brush getters read them.
    ''' </summary>
    Private _Background1 As Color
    Private _Background2 As Color
    Private _LightForeground As Color
    Private _WindowBorderBrush As Color
    Private _WindowBackground As Color
    Private _TileAereLight As Color


    ''' <summary>
    ''' Loading in the constructor means the properties already hold the theme's colours before any
    ''' binding reads them.
    ''' </summary>
    Sub New()
        Reload()
    End Sub

    ''' <summary>
    ''' Parses the whole resource on every call, with no caching, so a changed setting or resource
    ''' is picked up each time Reload runs.
    ''' </summary>
    Friend Sub Reload()
        Dim XMLStyle = System.Xml.Linq.XElement.Parse(My.Resources.BackgroundStyle)
        Dim ColorConverter As New ColorConverter
        ' The saved theme index chooses which AppColorStyle element to read, counted from zero in
        ' document order.
        Dim ColorIndex As Integer = My.Settings.BackgroundStyle
        Dim ColorStyle = XMLStyle.Elements("AppColorStyle")
        ' Out-of-range indexes fall back to the first theme; for example, with 3 themes an index
        ' of 5 gives Count - 1 = 2 < 5, so 0 is used, and an index of -1 also becomes 0. If the
        ' resource has no AppColorStyle element at all, Count - 1 is -1, the index is set to 0,
        ' and ElementAt then throws ArgumentOutOfRangeException.
        If ColorStyle.Count - 1 < ColorIndex Then
            ColorIndex = 0
        ElseIf ColorIndex < 0 Then
            ColorIndex = 0
        End If
        ' Each colour is the text of the first child element with that name, parsed by
        ' ColorConverter with invariant culture, so text such as a named colour or #AARRGGBB is
        ' accepted. A missing element makes First throw, and unparsable text makes the converter
        ' throw; fields assigned on earlier lines keep their new values in that case.
        Me._AppBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("AppBackground").First.Value), Color)
        Me._Background1 = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("Background1").First.Value), Color)
        Me._Background2 = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("Background2").First.Value), Color)
        Me._LightForeground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("LightForeground").First.Value), Color)
        Me._WindowBorderBrush = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("WindowBorderBrush").First.Value), Color)
        Me._WindowBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("WindowBackground").First.Value), Color)
        Me._TileAereLight = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("TileAereLight").First.Value), Color)
    End Sub

    ''' <summary>
    ''' The Color properties return the cached field and do no parsing; they change only after
    ''' Reload.
    ''' </summary>
    Public ReadOnly Property AppBackground As Color
        Get
            Return Me._AppBackground
        End Get
    End Property

    Public ReadOnly Property Background1 As Color
        Get
            Return Me._Background1
        End Get
    End Property
    Public ReadOnly Property Background2 As Color
        Get
            Return Me._Background2
        End Get
    End Property
    Public ReadOnly Property LightForeground As Color
        Get
            Return Me._LightForeground
        End Get
    End Property
    Public ReadOnly Property WindowBorderBrush As Color
        Get
            Return Me._WindowBorderBrush
        End Get
    End Property
    Public ReadOnly Property WindowBackground As Color
        Get
            Return Me._WindowBackground
        End Get
    End Property
    Public ReadOnly Property TileAereLight As Color
        Get
            Return Me._TileAereLight
        End Get
    End Property

    '筆刷
    Public ReadOnly Property AppBackground_Brush As Brush
        Get
            ' Each read returns a new SolidColorBrush, so callers never share a brush instance and
            ' a brush picked up before StyleChanged keeps the old colour.
            Return New SolidColorBrush(Me._AppBackground)
        End Get
    End Property
    Public ReadOnly Property Background_LinearBrush As Brush
        Get
            ' The gradient runs diagonally from the top-left corner (Background1 at offset 0) to
            ' the bottom-right corner (Background2 at offset 1) in coordinates relative to the
            ' painted area, because StartPoint (0,0) and EndPoint (1,1) are left in the default
            ' relative mapping.
            Dim Result As New LinearGradientBrush()
            Result.GradientStops.Add(New GradientStop(Me.Background1, 0.0))
            Result.GradientStops.Add(New GradientStop(Me.Background2, 1.0))
            Result.StartPoint = New System.Windows.Point(0, 0)
            Result.EndPoint = New System.Windows.Point(1, 1)
            Return Result
        End Get
    End Property
    Public ReadOnly Property LightForeground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._LightForeground)
        End Get
    End Property
    Public ReadOnly Property WindowBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(Me._WindowBorderBrush)
        End Get
    End Property
    Public ReadOnly Property WindowBackground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._WindowBackground)
        End Get
    End Property
    Public ReadOnly Property TileAereLight_Brush As Brush
        Get
            Return New SolidColorBrush(Me._TileAereLight)
        End Get
    End Property


    ''' <summary>
    ''' Reload must run first, because handlers of PropertyChanged read the properties straight away
    ''' and would otherwise receive the previous theme.
    ''' </summary>
    Friend Sub StyleChanged()
        Me.Reload()
        ' The strings must match the property names exactly; a renamed property that is not
        ' renamed here will not refresh its bindings. Both the Color and Brush forms are raised,
        ' so bindings to either one update.
        Me.OnPropertyChanged("AppBackground")
        Me.OnPropertyChanged("AppBackground_Brush")
        Me.OnPropertyChanged("Background1")
        Me.OnPropertyChanged("Background2")
        Me.OnPropertyChanged("Background_LinearBrush")
        Me.OnPropertyChanged("LightForeground")
        Me.OnPropertyChanged("LightForeground_Brush")
        Me.OnPropertyChanged("WindowBorderBrush")
        Me.OnPropertyChanged("WindowBorderBrush_Brush")
        Me.OnPropertyChanged("WindowBackground")
        Me.OnPropertyChanged("WindowBackground_Brush")
        Me.OnPropertyChanged("TileAereLight")
        Me.OnPropertyChanged("TileAereLight_Brush")
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for one property name; when no handler is attached, RaiseEvent does
    ''' nothing.
    ''' </summary>
    Private Sub OnPropertyChanged(s As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(s))
    End Sub


    ''' <summary>
    ''' Binding engines subscribe to this event through INotifyPropertyChanged to learn that a theme
    ''' has been reloaded.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' Holds the menu background and foreground colours of the selected theme, read from the same
''' AppColorStyle elements as BackgroundStyle.
''' </summary>
Public Class MenuStyle
    Implements System.ComponentModel.INotifyPropertyChanged
    '顏色屬性
    Private _MenuBackground As Color
    ''' <summary>
    ''' Written only by Reload and read by the properties below.
    ''' </summary>
    Private _MenuForeground As Color

    ''' <summary>
    ''' Loads the menu colours at construction so that the first binding sees the theme's values.
    ''' </summary>
    Sub New()
        Reload()
    End Sub

    ''' <summary>
    ''' Uses the same resource, setting and index fallback as BackgroundStyle.Reload but reads only
    ''' the two menu elements; a theme missing either one makes First throw.
    ''' </summary>
    Friend Sub Reload()
        Dim XMLStyle = System.Xml.Linq.XElement.Parse(My.Resources.BackgroundStyle)
        Dim ColorConverter As New ColorConverter
        ' The same saved index is used, so the menu colours always come from the same theme
        ' element as the background colours when both reload after one setting change.
        Dim ColorIndex As Integer = My.Settings.BackgroundStyle
        Dim ColorStyle = XMLStyle.Elements("AppColorStyle")
        ' An index beyond the last theme or below zero is replaced by 0, the first theme.
        If ColorStyle.Count - 1 < ColorIndex Then
            ColorIndex = 0
        ElseIf ColorIndex < 0 Then
            ColorIndex = 0
        End If
        ' Text of the first MenuBackground and MenuForeground children, converted with invariant
        ' culture into Color values.
        Me._MenuBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("MenuBackground").First.Value), Color)
        Me._MenuForeground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("MenuForeground").First.Value), Color)
    End Sub

    Public ReadOnly Property MenuBackground As Color
        Get
            Return Me._MenuBackground
        End Get
    End Property
    Public ReadOnly Property MenuForeground As Color
        Get
            Return Me._MenuForeground
        End Get
    End Property
    '筆刷
    Public ReadOnly Property MenuBackground_Brush As Brush
        Get
            ' A new brush is built on each read, so a brush obtained earlier keeps its colour
            ' after a reload.
            Return New SolidColorBrush(Me._MenuBackground)
        End Get
    End Property
    Public ReadOnly Property MenuForeground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._MenuForeground)
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the fields first, then raises all four names so each bound Color or Brush re-reads
    ''' the new values.
    ''' </summary>
    Friend Sub StyleChanged()
        Me.Reload()
        Me.OnPropertyChanged("MenuBackground")
        Me.OnPropertyChanged("MenuBackground_Brush")
        Me.OnPropertyChanged("MenuForeground")
        Me.OnPropertyChanged("MenuForeground_Brush")
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged with the given property name; the name must match a property for
    ''' bindings to react.
    ''' </summary>
    Private Sub OnPropertyChanged(s As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(s))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

''' <summary>
''' Holds the background, foreground and border colours of controls in four states (normal,
''' mouse-over, pressed, disabled), each state with three colours, read from the selected theme.
''' </summary>
Public Class NormalControlStyle
    Implements System.ComponentModel.INotifyPropertyChanged
    '顏色屬性
    Private _ControlNormalBackground As Color
    ''' <summary>
    ''' Twelve fields in total, one per state and role; only Reload assigns them.
    ''' </summary>
    Private _ControlNormalForeground As Color
    Private _ControlNormalBorderBrush As Color
    Private _ControlMouseoverBackground As Color
    Private _ControlMouseoverForeground As Color
    Private _ControlMouseoverBorderBrush As Color
    Private _ControlPressBackground As Color
    Private _ControlPressForeground As Color
    Private _ControlPressBorderBrush As Color
    Private _ControlDisableBackground As Color
    Private _ControlDisableForeground As Color
    Private _ControlDisableBorderBrush As Color

    ''' <summary>
    ''' Loads all twelve control colours during construction.
    ''' </summary>
    Sub New()
        Reload()
    End Sub

    ''' <summary>
    ''' Same parsing and index fallback as the other two classes; each of the twelve names must
    ''' exist in the chosen theme, or First throws and the fields after the missing one keep their
    ''' earlier values.
    ''' </summary>
    Friend Sub Reload()
        Dim XMLStyle = System.Xml.Linq.XElement.Parse(My.Resources.BackgroundStyle)
        Dim ColorConverter As New ColorConverter
        Dim ColorIndex As Integer = My.Settings.BackgroundStyle
        Dim ColorStyle = XMLStyle.Elements("AppColorStyle")
        ' For example, with 2 themes and a saved index of 2, Count - 1 = 1 < 2, so the first theme
        ' (index 0) is used.
        If ColorStyle.Count - 1 < ColorIndex Then
            ColorIndex = 0
        ElseIf ColorIndex < 0 Then
            ColorIndex = 0
        End If
        ' Every line reads the first child element with the given name in the chosen theme and
        ' converts its text to a Color with invariant culture.
        Me._ControlNormalBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlNormalBackground").First.Value), Color)
        Me._ControlNormalForeground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlNormalForeground").First.Value), Color)
        Me._ControlNormalBorderBrush = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlNormalBorderBrush").First.Value), Color)
        Me._ControlMouseoverBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlMouseoverBackground").First.Value), Color)
        Me._ControlMouseoverForeground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlMouseoverForeground").First.Value), Color)
        Me._ControlMouseoverBorderBrush = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlMouseoverBorderBrush").First.Value), Color)
        Me._ControlPressBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlPressBackground").First.Value), Color)
        Me._ControlPressForeground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlPressForeground").First.Value), Color)
        Me._ControlPressBorderBrush = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlPressBorderBrush").First.Value), Color)
        Me._ControlDisableBackground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlDisableBackground").First.Value), Color)
        Me._ControlDisableForeground = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlDisableForeground").First.Value), Color)
        Me._ControlDisableBorderBrush = CType(ColorConverter.ConvertFromInvariantString(ColorStyle.ElementAt(ColorIndex).Elements("ControlDisableBorderBrush").First.Value), Color)
    End Sub

    ''' <summary>
    ''' Plain getters over the cached fields; their values change only when Reload runs.
    ''' </summary>
    Public ReadOnly Property ControlNormalBackground As Color
        Get
            Return Me._ControlNormalBackground
        End Get
    End Property

    Public ReadOnly Property ControlNormalForeground As Color
        Get
            Return Me._ControlNormalForeground
        End Get
    End Property

    Public ReadOnly Property ControlNormalBorderBrush As Color
        Get
            Return Me._ControlNormalBorderBrush
        End Get
    End Property


    Public ReadOnly Property ControlMouseoverBackground As Color
        Get
            Return Me._ControlMouseoverBackground
        End Get
    End Property

    Public ReadOnly Property ControlMouseoverForeground As Color
        Get
            Return Me._ControlMouseoverForeground
        End Get
    End Property

    Public ReadOnly Property ControlMouseoverBorderBrush As Color
        Get
            Return Me._ControlMouseoverBorderBrush
        End Get
    End Property

    Public ReadOnly Property ControlPressBackground As Color
        Get
            Return Me._ControlPressBackground
        End Get
    End Property

    Public ReadOnly Property ControlPressForeground As Color
        Get
            Return Me._ControlPressForeground
        End Get
    End Property

    Public ReadOnly Property ControlPressBorderBrush As Color
        Get
            Return Me._ControlPressBorderBrush
        End Get
    End Property


    Public ReadOnly Property ControlDisableBackground As Color
        Get
            Return Me._ControlDisableBackground
        End Get
    End Property

    Public ReadOnly Property ControlDisableForeground As Color
        Get
            Return Me._ControlDisableForeground
        End Get
    End Property

    Public ReadOnly Property ControlDisableBorderBrush As Color
        Get
            Return Me._ControlDisableBorderBrush
        End Get
    End Property


    '畫刷
    Public ReadOnly Property ControlNormalBackground_Brush As Brush
        Get
            ' The brush getters each build a new SolidColorBrush from the matching field, so no
            ' brush instance is shared between readers.
            Return New SolidColorBrush(Me._ControlNormalBackground)
        End Get
    End Property

    Public ReadOnly Property ControlNormalForeground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlNormalForeground)
        End Get
    End Property


    Public ReadOnly Property ControlNormalBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlNormalBorderBrush)
        End Get
    End Property

    Public ReadOnly Property ControlMouseoverBackground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlMouseoverBackground)
        End Get
    End Property

    Public ReadOnly Property ControlMouseoverForeground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlMouseoverForeground)
        End Get
    End Property


    Public ReadOnly Property ControlMouseoverBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlMouseoverBorderBrush)
        End Get
    End Property

    Public ReadOnly Property ControlPressBackground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlPressBackground)
        End Get
    End Property

    Public ReadOnly Property ControlPressForeground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlPressForeground)
        End Get
    End Property


    Public ReadOnly Property ControlPressBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlPressBorderBrush)
        End Get
    End Property


    Public ReadOnly Property ControlDisableBackground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlDisableBackground)
        End Get
    End Property

    Public ReadOnly Property ControlDisableForeground_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlDisableForeground)
        End Get
    End Property


    Public ReadOnly Property ControlDisableBorderBrush_Brush As Brush
        Get
            Return New SolidColorBrush(Me._ControlDisableBorderBrush)
        End Get
    End Property

    ''' <summary>
    ''' Reload runs before any notification so that handlers read the colours of the newly selected
    ''' theme.
    ''' </summary>
    Friend Sub StyleChanged()
        Me.Reload()

        ' The names are grouped by state, each Color name followed by its Brush name; every string
        ' must match its property name exactly for the binding to refresh.
        Me.OnPropertyChanged("ControlNormalBackground")
        Me.OnPropertyChanged("ControlNormalBackground_Brush")
        Me.OnPropertyChanged("ControlNormalForeground")
        Me.OnPropertyChanged("ControlNormalForeground_Brush")
        Me.OnPropertyChanged("ControlNormalBorderBrush")
        Me.OnPropertyChanged("ControlNormalBorderBrush_Brush")

        Me.OnPropertyChanged("ControlMouseoverBackground")
        Me.OnPropertyChanged("ControlMouseoverBackground_Brush")
        Me.OnPropertyChanged("ControlMouseoverForeground")
        Me.OnPropertyChanged("ControlMouseoverForeground_Brush")
        Me.OnPropertyChanged("ControlMouseoverBorderBrush")
        Me.OnPropertyChanged("ControlMouseoverBorderBrush_Brush")

        Me.OnPropertyChanged("ControlPressBackground")
        Me.OnPropertyChanged("ControlPressBackground_Brush")
        Me.OnPropertyChanged("ControlPressForeground")
        Me.OnPropertyChanged("ControlPressForeground_Brush")
        Me.OnPropertyChanged("ControlPressBorderBrush")
        Me.OnPropertyChanged("ControlPressBorderBrush_Brush")

        Me.OnPropertyChanged("ControlDisableBackground")
        Me.OnPropertyChanged("ControlDisableBackground_Brush")
        Me.OnPropertyChanged("ControlDisableForeground")
        Me.OnPropertyChanged("ControlDisableForeground_Brush")
        Me.OnPropertyChanged("ControlDisableBorderBrush")
        Me.OnPropertyChanged("ControlDisableBorderBrush_Brush")
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for the named property; nothing happens when no handler is attached.
    ''' </summary>
    Private Sub OnPropertyChanged(s As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(s))
    End Sub
    ''' <summary>
    ''' This event, declared through INotifyPropertyChanged, lets bound controls update after
    ''' StyleChanged.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
