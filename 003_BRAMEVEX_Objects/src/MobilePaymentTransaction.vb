''' <summary>
''' A mobile payment transaction record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class MobilePaymentTransaction

    Public Property Amount As Decimal
    Public Property Approval As String
    Public Property CardLast4Numbers As String
    Public Property CardType As String
    Public Property Comment As String
    Public Property ConvenienceFee As Double
    Public Property CustomerName As String
    Public Property ExpirationDate As String
    Public Property LocationID As Integer
    Public Property MobilePaymentTypeID As String
    Public Property ParkingTransID As String
    Public Property ReferenceNumber As String
    Public Property StatusCode As String
    Public Property TicketNumber As String
    Public Property TipAmount As Double
    Public Property TransactionDateTime As DateTime
    Public Property TransactionID As Integer
    Public Property TransactionNumber As String
    Public Property TransactionType As String
    Public Property UserID As Integer

End Class
