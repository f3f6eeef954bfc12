' Maps the attribute strings "t" and "f" to Boolean and back. Any other input, in either
' direction, throws.
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(Boolean))>
Public Class tfToBoolean
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            ' value is typed Object, so these comparisons are late-bound string comparisons.
            If value = "t" Then Return True
            If value = "f" Then Return False
        End If
        ' Reached for non-strings and for any string other than exactly "t" or "f", including
        ' Nothing.
        Throw New Exception("有哪个家伙敢跟我卖萌乱改项目内容文件？是不是你！别看了，就是说你这个恶意卖萌的家伙！")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf (value) Is Boolean Then
            ' This reverses Convert, so a bound Boolean is written back as "t" or "f".
            Return If(CBool(value), "t", "f")
        End If
        Throw New Exception("这个卖萌地说咱坏了……")
    End Function
End Class
