' Stand-in for the outside ColorPicker control library, which can't be had here: a text box
' that takes a colour name or #AARRGGBB and gives it back as SelectedColor.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ColorPicker
    Inherits TextBox

    ''' <summary>
    ''' The colour that the text names; text that names no colour reads as transparent.
    ''' </summary>
    Public Property SelectedColor As Color
        Get
            Try
                Return CType(ColorConverter.ConvertFromString(Text), Color)
            Catch ex As Exception
                Return Colors.Transparent
            End Try
        End Get
        Set(value As Color)
            Text = value.ToString()
        End Set
    End Property
End Class
