''' <summary>
''' An user access record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class UserAccess

    Public Property AccessID As Integer
    Public Property AccessLevel As Integer
    Public Property UserID As Integer

End Class
