Public Class CashType
End Class
