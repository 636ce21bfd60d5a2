''' <summary>
''' An icdfpermission record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ICDFPermission

    Public Property AccessLevel As Integer
    Public Property LocationID As Integer
    Public Property PermissionID As Long
    Public Property PropertyID As Integer
    Public Property UserID As Integer

End Class
