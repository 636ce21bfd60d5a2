Public Class RetrievalStatusLocation
End Class
