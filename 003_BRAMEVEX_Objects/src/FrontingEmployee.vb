Public Class FrontingEmployee
End Class
