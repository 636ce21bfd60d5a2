''' <summary>
''' A parking pager record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParkingPager

    Public Property DeliveryDateTime As DateTime
    Public Property PageDateTime As DateTime
    Public Property PagerNumber As String
    Public Property ParkingTransID As Long
    Public Property RequestDateTime As DateTime

End Class
