''' <summary>
''' A posting record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Posting

    Public Property FailedPostReason As String
    Public Property GuestName As String
    Public Property LocationID As Integer
    Public Property OriginalTicketNumber As String
    Public Property ParkingTransID As Long
    Public Property Posted As Integer
    Public Property PostedBy As String
    Public Property PostedDateTime As DateTime
    Public Property PostedEmployeeID As Integer
    Public Property PostedMethod As String
    Public Property PostingAmount As Decimal
    Public Property PostingID As Long
    Public Property RateID As String
    Public Property ReferenceNumber As String
    Public Property RegistrationNumber As String
    Public Property RoomNumber As String
    Public Property TicketNumber As String
    Public Property TipAmount As Decimal

End Class
