Public Class Vehicle_Driver
End Class
