''' <summary>
''' A guest type record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class GuestType

    Public Property AllowSMSRequest As Boolean
    Public Property AllowValetPleaseRequest As Boolean
    Public Property AutomaticallyRetrieveAndDeliver As Boolean
    Public Property DefaultRateDesc As String
    Public Property DefaultRateID As Integer
    Public Property GuestTypeDesc As String
    Public Property GuestTypeID As Integer
    Public Property IsSelfParking As Boolean
    Public Property RequestPriority As Integer
    Public Property Shift4AccessToken As String
    Public Property Shift4AuthToken As String
    Public Property SixCardMerchantNumber As String
    Public Property SixCardValidationCode As String
    Public Property SystemGuestTypeDesc As String
    Public Property SystemGuestTypeID As Integer
    Public Property TicketEnd As String
    Public Property TicketNext As String
    Public Property TicketPrefix As String
    Public Property TicketStart As String
    Public Property UseAsDefault As Boolean

End Class
