' Turns a date-time string into a Chinese label for how long ago that time was. A non-string value
' and an unparsable string each get their own fixed label. ConvertFromDateString is Shared so that
' it can be called without a converter instance.
Imports System.Text
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(String))>
Public Class TimeStringToDiffString
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            Return ConvertFromDateString(CStr(value))
        Else
            Return "未曾打开"
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Shared Function ConvertFromDateString(ByVal dateText As String) As String
        ' IsDate and CDate parse using the current culture.
        If IsDate(dateText) Then
            Dim elapsed = Now() - CDate(dateText)
            ' The checks run from the coarsest unit to the finest, and the first unit with a
            ' positive value wins.
            Dim amount As Integer = elapsed.Days
            If amount > 1095 Then Return "几年前"
            If amount > 730 Then Return "两年前"
            If amount > 365 Then Return "一年前"
            If amount > 0 Then Return CStr(amount) & "日前"
            ' CInt uses banker's rounding: a 90-minute gap has Days 0 and TotalHours 1.5, which
            ' gives 2 and the 2-hours label.
            amount = CInt(elapsed.TotalHours)
            If amount > 0 Then Return CStr(amount) & "小时前"
            amount = CInt(elapsed.TotalMinutes)
            If amount > 0 Then Return CStr(amount) & "分钟前"
            amount = CInt(elapsed.TotalSeconds)
            ' Gaps from -2 to 3 seconds fall through to the "just now" label. Any time more than 2
            ' seconds ahead reaches here negative and gets the future label.
            If amount > 3 Then Return CStr(amount) & "秒前"
            If amount < -2 Then Return "未来时间"
            Return "刚刚"
        Else
            Return "未曾"
        End If
    End Function
End Class
