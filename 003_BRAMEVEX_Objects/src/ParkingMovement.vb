''' <summary>
''' A parking movement record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParkingMovement

    Public Property AreaID As Integer
    Public Property ParkedBy_EmployeeID As Integer
    Public Property ParkedSpace As String
    Public Property ParkingTransID As Long
    Public Property Reason As String

End Class
