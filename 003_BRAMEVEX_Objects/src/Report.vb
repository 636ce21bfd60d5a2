''' <summary>
''' Plain holder of a report's ID, name, description, file name and AccessLevel.
''' </summary>
Public Class Report
    Public Property AccessLevel As Integer
    Public Property ReportDesc As String
    Public Property ReportFileName As String
    Public Property ReportID As Integer
    Public Property ReportName As String
End Class
