''' <summary>
''' An alert log entry record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AlertLogEntry

    Public Property AlertId As Integer
    Public Property AlertLogId As Integer
    Public Property ByEmail As Boolean
    Public Property ByOnScreen As Boolean
    Public Property BySMS As Boolean
    Public Property IsActive As Boolean
    Public Property RecipientList As String
    Public Property RegisteredValue As String
    Public Property SendDateTime As DateTime
    Public Property SendText As String

End Class
