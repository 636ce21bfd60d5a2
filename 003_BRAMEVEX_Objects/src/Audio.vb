''' <summary>
''' An audio record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Audio

    Public Property Audio As String
    Public Property AudioID As Integer
    Public Property ParkingTransID As Long

End Class
