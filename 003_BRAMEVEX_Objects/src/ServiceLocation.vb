Public Class ServiceLocation
End Class
