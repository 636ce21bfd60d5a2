Public Class AutomatedReport
End Class
