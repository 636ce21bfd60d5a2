Public Class PlayerCardText
End Class
