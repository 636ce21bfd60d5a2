''' <summary>
''' A permission record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Permission

    Public Property ApplicationID As Integer
    Public Property IsCategory As Boolean
    Public Property PermissionDesc As String
    Public Property PermissionID As Integer
    Public Property PermissionName As String
    Public Property PermissionParentID As Integer

End Class
