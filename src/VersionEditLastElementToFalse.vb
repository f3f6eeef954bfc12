' Converts an XElement to False when it is the last child element of its parent, and to True
' otherwise. Every non-XElement value also gives True.
Imports System.Windows.Data
Imports System.Xml.Linq

<ValueConversion(GetType(XElement), GetType(Boolean))>
Public Class VersionEditLastElementToFalse
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is XElement Then
            Dim v = DirectCast(value, XElement)
            ' XElement.Equals is reference equality, so the element counts as last only if it is
            ' that exact node. The element must have a parent.
            If v.Equals(v.Parent.Elements().Last) Then Return False Else Return True
        End If
        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
