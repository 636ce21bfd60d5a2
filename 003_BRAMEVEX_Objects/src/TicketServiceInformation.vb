''' <summary>
''' A ticket service information record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TicketServiceInformation

    Public Property IsPrebooked As Boolean
    Public Property ServiceID As Integer

End Class
