''' <summary>
''' A hotel interface batch transaction record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class HotelInterfaceBatchTransaction

    Public Property HotelID As Integer
    Public Property Message As String
    Public Property MessageReceivedDateTime As DateTime
    Public Property Port As Integer
    Public Property Response As String
    Public Property ResponseDateTime As DateTime
    Public Property TransactionID As Integer

End Class
