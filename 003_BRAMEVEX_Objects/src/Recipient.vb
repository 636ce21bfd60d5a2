Public Class Recipient
End Class
