''' <summary>
''' A frequent parker activity record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class FrequentParkerActivity

    Public Property CheckIn_DateTime As DateTime
    Public Property FrequentParkerActivityID As Long
    Public Property LotId As String
    Public Property MasterDriverID As Long
    Public Property MasterFrequentParkerActivityID As Long
    Public Property MasterVehicleID As Long
    Public Property PaidDateTime As DateTime
    Public Property ParkingTransID As Long
    Public Property Points As Integer
    Public Property Status As Integer
    Public Property TicketNumber As String
    Public Property TotalFee As Decimal

End Class
