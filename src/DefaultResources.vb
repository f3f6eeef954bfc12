''' <summary>
''' Builds absolute paths to the default cover image and icon in the Resources folder beside the
''' application, without checking that either file exists.
''' </summary>
Public Class DefaultResources
    Public Shared ReadOnly Property DefaultCover As String
        Get
            Return IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources\DefaultCover.jpg")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultIcon As String
        Get
            Return IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources\DefaultCover.ico")
        End Get
    End Property
End Class
