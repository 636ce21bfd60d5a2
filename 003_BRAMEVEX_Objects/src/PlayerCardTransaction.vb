''' <summary>
''' A player card transaction record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class PlayerCardTransaction

    Public Property Amount As Decimal
    Public Property CustomerName As String
    Public Property DiscountID As Integer
    Public Property LocationID As Integer
    Public Property Notes As String
    Public Property ParkingTransID As String
    Public Property PlayerCard As String
    Public Property PlayerCardLevel As String
    Public Property PointsRedeemed As String
    Public Property RateID As String
    Public Property ReferenceNumber As String
    Public Property TicketNumber As String
    Public Property TipAmount As Decimal
    Public Property TransactionDateTime As DateTime
    Public Property TransactionID As Integer

End Class
