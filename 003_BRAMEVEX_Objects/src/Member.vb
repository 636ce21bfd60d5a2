Public Class Member
End Class
