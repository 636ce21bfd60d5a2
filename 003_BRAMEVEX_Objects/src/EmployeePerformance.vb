Public Class EmployeePerformance
End Class
