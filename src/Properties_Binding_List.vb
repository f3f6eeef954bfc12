' Declares a change-notifying class holding an XElement field set up to receive that element's
' events.
Imports System.ComponentModel

Public Class Properties_Binding_List
    Implements INotifyPropertyChanged
    Private WithEvents XES As XElement
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
