''' <summary>
''' An access time zone record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AccessTimeZone

    Public Property AccessTimeZoneID As Integer
    Public Property AccessTimeZoneName As String
    Public Property TimeEnd As String
    Public Property TimeEndNextDay As Boolean
    Public Property TimeStart As String

End Class
