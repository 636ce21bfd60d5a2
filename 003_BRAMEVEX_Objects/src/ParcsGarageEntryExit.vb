''' <summary>
''' A parcs garage entry exit record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParcsGarageEntryExit

    Public Property Direction As String
    Public Property MovementDatetime As DateTime
    Public Property PropertyDesc As String
    Public Property TicketNumber As String

End Class
