Public Class BlackOut
    Public Property BlackOutEndDateTime As DateTime
    Public Property BlackOutID As Integer
    Public Property BlackOutStartDateTime As DateTime
    Public Property FeedbackMsg As String
End Class
