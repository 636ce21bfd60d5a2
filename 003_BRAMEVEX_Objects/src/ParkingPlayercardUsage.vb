''' <summary>
''' A parking playercard usage record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParkingPlayercardUsage

    Public Property ArrivalOrRequest As String
    Public Property ArrivalOrRequestDatetime As String
    Public Property ParkingTransID As Long
    Public Property PlayerCard As String
    Public Property TicketNumber As String

End Class
