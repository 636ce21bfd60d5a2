''' <summary>
''' Plain holder of a reservation type's ID, description, prefix and ServiceVendorID.
''' </summary>
Public Class ReservationType

    Public Property ReservationPrefix As String
    Public Property ReservationTypeDesc As String
    Public Property ReservationTypeID As Long
    Public Property ServiceVendorID As Integer

End Class
