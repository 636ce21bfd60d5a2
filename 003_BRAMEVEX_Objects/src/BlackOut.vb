Public Class BlackOut
End Class
