Public Class Application
End Class
