Public Class EmployeeForSearch
    Public Property EmployeeID As Integer
    Public Property EmployeeNumber As String
    Public Property FirstName As String
    Public Property LastName As String
End Class
