''' <summary>
''' A cash transaction record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CashTransaction

    Public Property Amount As Decimal
    Public Property AmountTendered As Decimal
    Public Property CashTypeID As Integer
    Public Property LocationID As Integer
    Public Property ParkingTransID As String
    Public Property RateID As String
    Public Property ReferenceNumber As String
    Public Property StatusCode As String
    Public Property TicketNumber As String
    Public Property TipAmount As Decimal
    Public Property TransactionDateTime As DateTime
    Public Property TransactionID As Integer

End Class
