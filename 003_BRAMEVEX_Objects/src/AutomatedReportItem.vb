''' <summary>
''' An automated report item record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AutomatedReportItem

    Public Property ARIID As Long
    Public Property Title As String

End Class
