''' <summary>
''' A valet waiting in an area, for the fronting monitor, as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class FrontingMonitorEmployee

    Public Property AreaID As Integer
    Public Property Balance As Integer
    Public Property EmployeeID As Integer
    Public Property EmployeeName As String
    Public Property IsOnBreak As Boolean
    Public Property MinutesWaiting As Integer
    Public Property QueuePosition As Integer

End Class
