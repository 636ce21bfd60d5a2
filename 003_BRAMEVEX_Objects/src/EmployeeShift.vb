''' <summary>
''' An employee shift record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class EmployeeShift

    Public Property Description As String
    Public Property EndTime As String
    Public Property ShiftNumber As Integer
    Public Property StartTime As String

End Class
