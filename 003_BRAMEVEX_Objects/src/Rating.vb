''' <summary>
''' A rating record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Rating

    Public Property Comments As String
    Public Property [Module] As String
    Public Property ParkingTransID As Long
    Public Property Rating As Integer
    Public Property RatingID As Long
    Public Property TicketInformation As TicketInformation

End Class
