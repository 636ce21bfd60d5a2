Public Class SessionKey
End Class
