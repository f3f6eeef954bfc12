''' <summary>
''' Declares what a file-editing window must expose and do, plus a byte-sized enum of the three
''' answers to a save prompt.
''' </summary>
Public Interface FileEdiWindow
    ReadOnly Property FilePath As String
    ReadOnly Property FileCode As String
    ReadOnly Property FileHeaderText As String
    ReadOnly Property HasSaved As Boolean
    Sub Save()
    Function Close(SaveState As SaveState) As Boolean
    ReadOnly Property IsLoad As Boolean
    Sub TryAct()

End Interface

Public Enum AskSaveResault As Byte
    Save
    NoSave
    Cancel
End Enum
