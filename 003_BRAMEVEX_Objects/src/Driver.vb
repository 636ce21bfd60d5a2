''' <summary>
''' A driver record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Driver

    Public Property DriverID As Integer
    Public Property VehicleID As Long

End Class
