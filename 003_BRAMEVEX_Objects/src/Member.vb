''' <summary>
''' A member record as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Member

    Public Property FirstName As String
    Public Property LastName As String
    Public Property MemberID As Integer
    Public Property MemberLevel As String
    Public Property MemberNumber As String

End Class
