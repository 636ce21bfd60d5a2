Public Class SwitchRate
End Class
