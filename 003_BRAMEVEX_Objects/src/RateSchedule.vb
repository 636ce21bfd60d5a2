''' <summary>
''' A rate schedule record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class RateSchedule

    Public Property ChargeMaximumOverMidnight As Boolean
    Public Property DelayedStartTime As String
    Public Property DropOutRateID As Integer
    Public Property EarlyBirdEntryEnd As String
    Public Property EarlyBirdEntryStart As String
    Public Property EarlyBirdExitEnd As String
    Public Property EarlyBirdExitStart As String
    Public Property FlatAmount As Decimal
    Public Property MaxAmount As Decimal
    Public Property MaxBilledAmount As Decimal
    Public Property MaxTotalHrs As Integer
    Public Property OvernightEntryAfter As String
    Public Property OvernightExitBefore As String
    Public Property RateScheduleDesc As String
    Public Property RateScheduleID As Integer
    Public Property RateScheduleTypeID As Integer

End Class
