Public Class CreditCardType
End Class
