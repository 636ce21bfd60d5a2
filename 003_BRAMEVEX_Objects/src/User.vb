''' <summary>
''' An user record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class User

    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Address3 As String
    Public Property CreatedBy As String
    Public Property DomainAccount As String
    Public Property EmailAddress As String
    Public Property EmployeeID As Integer
    Public Property FirstName As String
    Public Property ICDFPermissions As List(Of ICDFPermission)
    Public Property LastName As String
    Public Property LastUpdateBy As String
    Public Property LogonAttempts As Integer
    Public Property PhoneNumber As String
    Public Property PWD As String
    Public Property Status As String
    Public Property UserID As Integer
    Public Property Username As String
    Public Property UserProfileID As Integer

End Class
