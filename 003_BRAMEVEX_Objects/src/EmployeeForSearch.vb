Public Class EmployeeForSearch
End Class
