Public Class ScheduledRequest
End Class
