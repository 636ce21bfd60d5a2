''' <summary>
''' An employee time record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class EmployeeTime

    Public Property AreaID As Integer
    Public Property EmployeeID As Integer
    Public Property EmployeeTimeLogs As DataTable
    Public Property EndBreak1 As DateTime
    Public Property EndBreak2 As DateTime
    Public Property EndBreak3 As DateTime
    Public Property EndDateTime As DateTime
    Public Property LocationID As Integer
    Public Property ShiftID As Integer
    Public Property ShiftNumber As Integer
    Public Property StartBreak1 As DateTime
    Public Property StartBreak2 As DateTime
    Public Property StartBreak3 As DateTime
    Public Property StartDateTime As DateTime
    Public Property Tips As Double
    Public Property TotalParks As Integer
    Public Property TotalPulls As Integer
    Public Property TotalWorkHours As Double

End Class
