''' <summary>
''' A vehicle image record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class VehicleImage

    Public Property ImageName As String
    Public Property IsMain As Boolean
    Public Property ParkingTransID As Long

End Class
