''' <summary>
''' A case note record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CaseNote

    Public Property CaseID As Long
    Public Property Note As String
    Public Property NoteID As Long
    Public Property UserID As Long

End Class
