Public Class ExpiredTicket
End Class
