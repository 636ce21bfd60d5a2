''' <summary>
''' A driver record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Driver

    Public Property DriverID As Integer
    Public Property FirstName As String
    Public Property LastName As String
    Public Property PlayerCard As String
    Public Property VehicleID As Long
    Public Property VIPNumber As String

End Class
