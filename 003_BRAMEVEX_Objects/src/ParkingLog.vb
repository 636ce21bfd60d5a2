''' <summary>
''' A parking log record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParkingLog

    Public Property FieldChanged As String
    Public Property NewValue As Integer
    Public Property OldValue As Integer
    Public Property ParkingTransID As Long
    Public Property Reason As String

End Class
