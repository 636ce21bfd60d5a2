''' <summary>
''' A Kronos export row (one punch) as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class KronosFileRecord

    Public Property EmployeeNumber As String
    Public Property PayCode As String
    Public Property PunchDate As String
    Public Property PunchTime As String
    Public Property PunchType As String

End Class
