''' <summary>
''' An access time zone range record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AccessTimeZoneRange

    Public Property AccessTimeZoneID As Integer
    Public Property AccessTimeZoneRangeID As Integer
    Public Property EndDayOfWeek As String
    Public Property EndTimeOfDay As String
    Public Property SequenceNumber As Integer
    Public Property StartDayOfWeek As String
    Public Property StartTimeOfDay As String

End Class
