''' <summary>
''' A snapshot choice record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class SnapshotChoice

    Public Property DatastreamID As Integer
    Public Property DatastreamName As String
    Public Property DayOfWeek As Integer
    Public Property DayOfWeekName As String
    Public Property EndDateTime As DateTime
    Public Property EndTime As String
    Public Property LocationID As Integer
    Public Property LocationName As String
    Public Property Name As String
    Public Property SnapshotChoiceID As Integer
    Public Property StartDateTime As DateTime
    Public Property StartTime As String
    Public Property UserID As Integer

End Class
