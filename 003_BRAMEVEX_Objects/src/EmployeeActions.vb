''' <summary>
''' An employee actions record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class EmployeeActions

    Public Property ActionDateTime As DateTime
    Public Property ActionType As Decimal
    Public Property EmployeeActionID As Integer
    Public Property EmployeeID As Integer
    Public Property ParkingTransID As Integer

End Class
