Public Class RetrievalStatus
End Class
