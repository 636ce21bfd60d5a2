''' <summary>
''' A threshold alert record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ThresholdAlert

    Public Property EmailList As String
    Public Property IsByEmail As Boolean
    Public Property IsBySMS As Boolean
    Public Property Message As String
    Public Property SMSList As String
    Public Property ThresholdAlertDesc As String
    Public Property ThresholdAlertID As Long
    Public Property ThresholdID As Integer

End Class
