''' <summary>
''' An user profile record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class UserProfile

    Public Property UserProfileDesc As String
    Public Property UserProfileID As Integer

End Class
