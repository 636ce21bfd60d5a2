''' <summary>
''' A comp transaction record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CompTransaction

    Public Property Amount As Decimal
    Public Property LocationID As Integer
    Public Property ParkingTransID As String
    Public Property PlayerCard As String
    Public Property RateID As String
    Public Property ReferenceNumber As String
    Public Property StatusCode As String
    Public Property TicketNumber As String
    Public Property TransactionDateTime As DateTime
    Public Property TransactionID As Integer

End Class
