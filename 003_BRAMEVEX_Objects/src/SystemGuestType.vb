''' <summary>
''' A system guest type record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class SystemGuestType

    ''' <summary>The SystemGuestTypeID of hotel guests.</summary>
    Public Const Hotel As Integer = 1
    ''' <summary>The SystemGuestTypeID of hotel guests who leave by other transport.</summary>
    Public Const HotelAlternateTransportation As Integer = 2

    Public Property SystemGuestTypeID As Integer
    Public Property SystemGuestTypeDesc As String

End Class
