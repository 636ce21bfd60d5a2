''' <summary>
''' Holds a request schedule's ID, ticket number, title and description plus one String per weekday,
''' whose format nothing here parses or checks.
''' </summary>
Public Class ScheduledRequest
    Public Property Description As String
    Public Property Friday As String
    Public Property Monday As String
    Public Property RequestScheduleID As Integer
    Public Property Saturday As String
    Public Property Sunday As String
    Public Property Thursday As String
    Public Property TicketNumber As String
    Public Property Title As String
    Public Property Tuesday As String
    Public Property Wednesday As String
End Class
