' Two WPF value converters that turn an XML index element into the child elements a list binds to,
' filtered by user settings. RecordsItemListSourcesGettor accepts an "i" element in
' RecordsIndex_Namespace and yields its "r" children: all of them when ShowDisposeRecords is on,
' otherwise only those whose d attribute is "f". StoryItemsListGottor accepts a "g" element in
' StoryIndex_Namespace and yields "s" children filtered by their b and c attributes, according to
' ShowBranchStory and ShowDisposeStory. Any other value gives Nothing. ConvertBack returns
' Nothing, so the bindings only work from source to target.
Imports System.Windows
Imports System.Windows.Data
Imports System.Xml.Linq

<ValueConversion(GetType(XElement), GetType(IEnumerable(Of XElement)))>
Public Class RecordsItemListSourcesGettor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) OrElse TypeOf value IsNot XElement Then Return Nothing

        Dim element = DirectCast(value, XElement)
        Dim ns = RecordsIndex_Namespace
        ' Both the namespace and the local name must match, so an element named "i" in another
        ' namespace gives Nothing.
        If element.Name.Namespace = ns AndAlso element.Name.LocalName = "i" Then
            ' The setting is read on each conversion, so a change takes effect only when the
            ' binding converts again.
            Dim FIsShow = My.Settings.ShowDisposeRecords
            If FIsShow Then Return element.Elements(ns.GetName("r"))

            ' An "r" element with no d attribute is left out, because its missing attribute is not
            ' equal to "f".
            Return element.Elements(ns.GetName("r")).Where(Function(x) x.@d = "f")
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

<ValueConversion(GetType(XElement), GetType(IEnumerable(Of XElement)))>
Public Class StoryItemsListGottor
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
                            culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) OrElse TypeOf value IsNot XElement Then Return Nothing

        Dim element = DirectCast(value, XElement)
        Dim ns = StoryIndex_Namespace
        If element.Name.Namespace = ns AndAlso element.Name.LocalName = "g" Then
            Dim FBIsShow = My.Settings.ShowBranchStory
            Dim FDIsShow = My.Settings.ShowDisposeStory
            ' With both settings on, every "s" child is returned unfiltered.
            If FBIsShow And FDIsShow Then Return element.Elements(ns.GetName("s"))
            ' Not applies to the whole comparison, so an element with no b attribute is kept. Only
            ' elements whose b is exactly "t" are dropped.
            If FDIsShow Then Return element.Elements(ns.GetName("s")).Where(Function(x) Not x.@b = "t")
            If FBIsShow Then Return element.Elements(ns.GetName("s")).Where(Function(x) Not x.@c = "t")

            ' With both settings off, an element is kept only if c and b are both exactly "f", so
            ' a missing attribute excludes it.
            Return element.Elements(ns.GetName("s")).Where(Function(x) x.@c = "f" And x.@b = "f")
        End If
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
                               culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
