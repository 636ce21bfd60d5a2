''' <summary>
''' A rate schedule timeframe record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class RateScheduleTimeframe

    Public Property Amount As Decimal
    Public Property BilledAmount As Decimal
    Public Property ChargePartialInterval As Boolean
    Public Property RateScheduleID As Integer
    Public Property RateScheduleTimeFrameID As Integer
    Public Property RateScheduleTimeframeTypeID As Integer
    Public Property RoundPartialInterval As Boolean
    Public Property SequenceNumber As Integer
    Public Property TimeframeEnd As String
    Public Property TimeframeRecurrenceMinutes As Integer
    Public Property TimeframeStart As String

End Class
