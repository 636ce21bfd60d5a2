''' <summary>
''' A location record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Location

    Public Property GroupArea As Integer
    Public Property HotelID As Integer
    Public Property LocationCode As String
    Public Property LocationColor As String
    Public Property LocationDesc As String
    Public Property LocationID As Integer
    Public Property LocationPrinter As String

End Class
