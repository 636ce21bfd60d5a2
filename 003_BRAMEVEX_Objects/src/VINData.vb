Public Class VINData
End Class
