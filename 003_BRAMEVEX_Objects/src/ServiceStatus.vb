Public Class ServiceStatus
End Class
