''' <summary>
''' A garage entry exit record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class GarageEntryExit

    Public Property AreaID As Integer
    Public Property DeviceID As Integer
    Public Property Direction As String
    Public Property EmployeeID As Integer
    Public Property ParkingTransID As Long

End Class
