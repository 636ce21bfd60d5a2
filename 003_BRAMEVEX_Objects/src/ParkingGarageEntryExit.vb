''' <summary>
''' Holds four settable values with no logic: Direction text, EmployeeID, MovementDateTime,
''' ParkingTransID.
''' </summary>
Public Class ParkingGarageEntryExit

    Public Property Direction As String
    Public Property EmployeeID As Integer
    Public Property MovementDateTime As DateTime
    Public Property ParkingTransID As Long

End Class
