''' <summary>
''' Event argument classes: one carries an XElement to show read-only, the other a byte key with the
''' new text it now holds.
''' </summary>
Public Class OpenVersionReadOnlyWindowEventArgs
    Inherits EventArgs
    Public Property SourceXelement As System.Xml.Linq.XElement
End Class

Public Class QuickInputChangedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Both values are set only here; the properties have no setters, so handlers cannot change
    ''' them.
    ''' </summary>
    Sub New(ByVal key As Byte, ByVal newvalue As String)
        _Key = key : _NewValue = newvalue
    End Sub
    Private _Key As Byte
    Public ReadOnly Property Key As Byte
        Get
            Return _Key
        End Get
    End Property

    Private _NewValue As String
    Public ReadOnly Property NewValue As String
        Get
            Return _NewValue
        End Get
    End Property
End Class
