''' <summary>
''' Holds one automated report record; ConvertToList fills each property from the result column with
''' the same name.
''' </summary>
Public Class AutomatedReport
    Public Property AutomatedReportID As Integer
    Public Property ExportFormat As String
    Public Property GroupID As Integer
    Public Property ReportID As Integer
    Public Property ReportName As String
End Class
