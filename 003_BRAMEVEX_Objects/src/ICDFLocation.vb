Public Class ICDFLocation
End Class
