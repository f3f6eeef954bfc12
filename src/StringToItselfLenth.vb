' Binds a string to its character count and gives 0 for Nothing or any non-string value.
' ConvertBack returns Nothing, so the binding only works from source to target.
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(Integer))>
Public Class StringToItselfLenth
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            ' Length counts UTF-16 code units, so a character outside the Basic Multilingual Plane
            ' adds 2.
            Return CStr(value).Length
        Else
            Return 0
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
