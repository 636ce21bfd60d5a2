Public Class ReservationType
End Class
