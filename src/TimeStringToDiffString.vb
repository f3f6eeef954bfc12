Imports System.Text
Imports System.Windows.Data

<ValueConversion(GetType(String), GetType(String))>
Public Class TimeStringToDiffString
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            Dim vDate = CStr(value)
            Return ConvertFromDateString(vDate)
        Else
            Return "未曾打开"
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Shared Function ConvertFromDateString(ByVal i$) As String
        If IsDate(i) Then
            Dim t As Date = Now()
            Dim d = Now() - CDate(i)
            Dim l% = d.Days
            ' Day buckets come first. 400 days gives the one-year text, and 5 days gives the count
            ' plus a day suffix.
            If l > 1095 Then Return "几年前"
            If l > 730 Then Return "两年前"
            If l > 365 Then Return "一年前"
            If l > 0 Then Return CStr(l) & "日前"
            ' CInt rounds, so 40 minutes (0.67 hours) reads as 1 hour, while 20 minutes rounds to
            ' 0 and falls to minutes.
            l = CInt(d.TotalHours)
            If l > 0 Then Return CStr(l) & "小时前"
            l = CInt(d.TotalMinutes)
            If l > 0 Then Return CStr(l) & "分钟前"
            l = CInt(d.TotalSeconds)
            If l > 3 Then Return CStr(l) & "秒前"
            ' A future time passes every bucket and lands here below -2.
            If l < -2 Then Return "未来时间"
            Return "刚刚"
        Else
            Return "未曾"
        End If
    End Function
End Class
