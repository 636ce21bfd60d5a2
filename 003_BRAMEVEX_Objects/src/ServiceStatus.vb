''' <summary>
''' A service status record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ServiceStatus

    Public Property LastRunDateTime As DateTime
    Public Property Message As String
    Public Property ServiceName As String
    Public Property ServiceStatusID As Integer
    Public Property Status As String

End Class
