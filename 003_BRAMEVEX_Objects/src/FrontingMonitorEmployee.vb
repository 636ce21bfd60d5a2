Public Class FrontingMonitorEmployee
End Class
