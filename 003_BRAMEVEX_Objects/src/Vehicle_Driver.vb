''' <summary>
''' A plain record of four IDs: MasterDriverID and MasterVehicleID are Long, while LotID and
''' MasterVehicleDriverID are strings.
''' </summary>
Public Class Vehicle_Driver
    Public Property LotID As String
    Public Property MasterDriverID As Long
    Public Property MasterVehicleDriverID As String
    Public Property MasterVehicleID As Long
End Class
