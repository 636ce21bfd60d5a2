''' <summary>
''' A hotel record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Hotel

    Public Property ArrivalListURL As String
    Public Property HotelDesc As String
    Public Property HotelID As Integer
    Public Property HotelIPAddress As String
    Public Property HotelPort As String
    Public Property InterfaceIPAddress As String
    Public Property InterfacePort As Integer
    Public Property InterfaceType As String
    Public Property Shift4AccessToken As String
    Public Property Shift4AuthToken As String

End Class
