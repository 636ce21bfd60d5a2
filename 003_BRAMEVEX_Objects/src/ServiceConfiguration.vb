''' <summary>
''' A service configuration record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ServiceConfiguration

    Public Property EveryXDays As Integer
    Public Property EveryXMinutes As Integer
    Public Property EveryXMonths As Integer
    Public Property EveryXWeeks As Integer
    Public Property IsDaily As Boolean
    Public Property IsEnabled As Boolean
    Public Property IsMonthly As Boolean
    Public Property IsWeekly As Boolean
    Public Property MonthDay As Integer
    Public Property OnFriday As Boolean
    Public Property OnMonday As Boolean
    Public Property OnSaturday As Boolean
    Public Property OnSunday As Boolean
    Public Property OnThursday As Boolean
    Public Property OnTuesday As Boolean
    Public Property OnWednesday As Boolean
    Public Property StartDateTime As DateTime
    Public Property TaskID As String

End Class
