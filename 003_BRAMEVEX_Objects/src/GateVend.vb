''' <summary>
''' A gate vend record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class GateVend

    Public Property ContractParkerID As Long
    Public Property Credentials As String
    Public Property CustomerName As String
    Public Property DeviceID As Integer
    Public Property EmployeeID As Integer
    Public Property IsGateOpen As Boolean
    Public Property ParkingTransID As Long
    Public Property ReasonID As Integer
    Public Property TypeID As Integer

End Class
