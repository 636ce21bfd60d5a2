''' <summary>
''' A player card entry record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class PlayerCardEntry

    Public Property Direction As String
    Public Property DiscountID As Integer
    Public Property EntryDateTime As DateTime
    Public Property EntryEmployeeID As Integer
    Public Property EntryType As String
    Public Property GuestName As String
    Public Property LocationID As Integer
    Public Property ParkingTransID As Integer
    Public Property PlayerCard As String
    Public Property PlayerCardEntryID As Integer
    Public Property RateID As Integer

End Class
