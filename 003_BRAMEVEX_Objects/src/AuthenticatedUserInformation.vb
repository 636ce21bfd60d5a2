''' <summary>
''' An authenticated user information record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AuthenticatedUserInformation

    Public Property UserID As Integer
    Public Property Username As String

End Class
