' Loads a file path string into a BitmapImage for binding. It returns Nothing for non-strings, for
' paths that do not exist, and for any exception raised while building the image.
Imports System.IO
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

<ValueConversion(GetType(String), GetType(BitmapImage))>
Public Class StringToBitmapImage
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            Dim filePath = CStr(value)
            If File.Exists(filePath) Then
                Dim result As New BitmapImage
                result.BeginInit()
                ' OnLoad decodes the whole file during EndInit, so the file is not held open
                ' afterwards. IgnoreImageCache decodes it again each time rather than reusing an
                ' image cached for the same URI.
                result.CacheOption = BitmapCacheOption.OnLoad
                result.CreateOptions = BitmapCreateOptions.IgnoreImageCache
                Try
                    ' New Uri throws on a relative path, and that exception is handled by the
                    ' Catch below.
                    result.UriSource = New Uri(filePath)
                    result.EndInit()
                Catch ex As Exception
                    Try
                        ' Whether this second EndInit succeeds or throws, the caller receives
                        ' Nothing.
                        result.EndInit()
                    Catch ex1 As Exception
                        Return Nothing
                    End Try
                    Return Nothing
                End Try
                Return result
            Else
                Return Nothing
            End If
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
