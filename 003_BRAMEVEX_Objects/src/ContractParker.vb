''' <summary>
''' A contract parker record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ContractParker

    Public Property AccessGroups As List(Of AccessGroup)
    Public Property AccessTimeZoneID As Integer
    Public Property Active As Boolean
    Public Property ContractParkerID As Integer
    Public Property Driver As Driver
    Public Property DriverID As Long
    Public Property GarageStatus As String
    Public Property IsPassbackControlled As Boolean
    Public Property SharedAccountID As Integer
    Public Property TicketNumber As String
    Public Property ValidThroughDate As DateTime
    Public Property Vehicle As Vehicle
    Public Property VehicleID As Long

End Class
