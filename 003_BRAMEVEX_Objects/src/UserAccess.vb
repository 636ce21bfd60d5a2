Public Class UserAccess
End Class
