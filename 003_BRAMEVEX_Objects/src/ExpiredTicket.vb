Public Class ExpiredTicket
    Public Property ExpirationDateTime As DateTime
    Public Property ParkingTransID As Long
    Public Property PhoneNumber As String
    Public Property TicketNumber As String
End Class
