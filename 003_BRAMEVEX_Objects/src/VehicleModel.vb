''' <summary>
''' A vehicle model record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class VehicleModel

    Public Property MakeID As Integer
    Public Property ModelDesc As String
    Public Property ModelID As Integer
    Public Property OversizedRateID As Integer

End Class
