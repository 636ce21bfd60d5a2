''' <summary>
''' A hotel registration record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class HotelRegistration

    Public Property ArrivalDate As DateTime
    Public Property BagsCount As Integer
    Public Property ClaimCheck As String
    Public Property DepartureDate As DateTime
    Public Property GarageStatus As String
    Public Property GroupCode As String
    Public Property GuestName As String
    Public Property HotelID As Integer
    Public Property PlayerCardNumber As String
    Public Property RegistrationID As Long
    Public Property RegistrationNumber As String
    Public Property RoomKey As String
    Public Property RoomKeyStatus As String
    Public Property RoomNumber As String
    Public Property RoomStatus As String

End Class
