Public Class EmployeePerformance
    Public Property EmployeeID As Integer
    Public Property EmployeeNumber As String
    Public Property FirstName As String
    Public Property Hour As Integer
    Public Property LastName As String
    Public Property TotalParks As Integer
    Public Property TotalRetrievals As Integer
    Public Property TotalVehicles As Integer
End Class
