<ValueConversion(GetType(Brush), GetType(Brush))>
Public Class DarkerBackground
    Implements IValueConverter

    ''' <summary>
    ''' Returns a copy of the brush with the red, green and blue of each colour multiplied by the
    ''' factor in ConverterParameter, for example "0.5". The colours come out opaque, so text drawn
    ''' with them shows over a transparent window. A value that is not a brush is returned as it is.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim brush As Brush = TryCast(value, Brush)
        If IsNothing(brush) Then Return value
        Dim factor As Double = Double.Parse(CStr(parameter), Globalization.CultureInfo.InvariantCulture)
        Dim darker = Function(c As Color) Color.FromRgb(CByte(c.R * factor), CByte(c.G * factor), CByte(c.B * factor))
        brush = brush.Clone()
        If TypeOf brush Is SolidColorBrush Then
            CType(brush, SolidColorBrush).Color = darker(CType(brush, SolidColorBrush).Color)
        ElseIf TypeOf brush Is GradientBrush Then
            For Each gs As GradientStop In CType(brush, GradientBrush).GradientStops
                gs.Color = darker(gs.Color)
            Next
        End If
        Return brush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
