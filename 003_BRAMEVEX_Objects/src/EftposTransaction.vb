''' <summary>
''' An eftpos transaction record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class EftposTransaction

    Public Property Address As String
    Public Property Amount As Decimal
    Public Property Approval As String
    Public Property CardLast4Numbers As String
    Public Property CardToken As String
    Public Property Comment As String
    Public Property CustomerName As String
    Public Property ExpirationDate As String
    Public Property LocationID As Integer
    Public Property ParkingTransID As String
    Public Property RateID As String
    Public Property ReferenceNumber As String
    Public Property StatusCode As String
    Public Property TicketNumber As String
    Public Property TipAmount As Decimal
    Public Property TransactionDateTime As DateTime
    Public Property TransactionID As Integer
    Public Property TransactionNumber As String
    Public Property TransactionType As String
    Public Property ZipCode As String

End Class
