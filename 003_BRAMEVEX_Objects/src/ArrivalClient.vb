''' <summary>
''' An arrival client record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ArrivalClient

    Public Property Arrival As String
    Public Property Departure As String
    Public Property Name As String
    Public Property Rate As String
    Public Property ReservationNumber As String
    Public Property Roomnumber As String
    Public Property Vip As String

End Class
