''' <summary>
''' A VIN decode record as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class VINData

    Public Property Make As String
    Public Property Model As String
    Public Property VIN As String
    Public Property Year As String

End Class
