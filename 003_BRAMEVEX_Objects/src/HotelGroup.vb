''' <summary>
''' A hotel group record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class HotelGroup

    Public Property GroupCode As String
    Public Property GroupID As Integer
    Public Property RateID As Integer

End Class
