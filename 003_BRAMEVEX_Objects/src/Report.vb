''' <summary>
''' A report record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Report

    Public Property AccessLevel As Integer
    Public Property ReportID As Integer

End Class
