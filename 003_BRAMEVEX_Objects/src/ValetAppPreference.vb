''' <summary>
''' A valet app preference record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ValetAppPreference

    Public Property EmployeeID As Integer
    Public Property Preference As String

End Class
