''' <summary>
''' A garage access record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class GarageAccess

    Public Property DeviceID As Integer
    Public Property EmployeeNumber As String
    Public Property GarageAccessDateTime As DateTime
    Public Property GarageAccessID As Integer
    Public Property IsSuccess As Boolean
    Public Property Message As String
    Public Property TicketNumber As String

End Class
