''' <summary>
''' An employee time log record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class EmployeeTimeLog

    Public Property FieldChange As String
    Public Property NewValue As String
    Public Property PreviousValue As String
    Public Property Reason As String
    Public Property ShiftID As Integer

End Class
