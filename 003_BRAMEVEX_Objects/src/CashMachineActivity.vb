''' <summary>
''' A cash machine activity record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CashMachineActivity

    Public Property ActivityDateTime As DateTime
    Public Property CashMachineActivityDescription As String
    Public Property CashMachineActivityID As Integer
    Public Property CashMachineActivityTypeID As Integer
    Public Property DeviceID As Integer

End Class
