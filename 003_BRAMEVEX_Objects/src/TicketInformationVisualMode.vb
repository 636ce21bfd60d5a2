''' <summary>
''' A ticket information visual mode record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TicketInformationVisualMode

    Public Property ArrivalDateTime As DateTime
    Public Property ImagePath As String
    Public Property TicketNumber As String

End Class
