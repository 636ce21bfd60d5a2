''' <summary>
''' A mileage record as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AlaskaMileageRecord

    Public Property MileageRecordID As Integer
    Public Property MileagePlanNumber As String
    Public Property Miles As Integer
    Public Property RecordDateTime As DateTime
    Public Property TicketNumber As String

End Class
