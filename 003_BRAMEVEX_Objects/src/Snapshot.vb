Public Class Snapshot
End Class
