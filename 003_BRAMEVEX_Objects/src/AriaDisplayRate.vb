''' <summary>
''' An aria display rate record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AriaDisplayRate

    Public Property AriaDisplayRateID As Integer
    Public Property Line1Label As String
    Public Property Line1Value As String
    Public Property Line2Label As String
    Public Property Line2Value As String
    Public Property Line3Label As String
    Public Property Line3Value As String
    Public Property Line4Label As String
    Public Property Line4Value As String
    Public Property Line5Label As String
    Public Property Line5Value As String
    Public Property Line6Label As String
    Public Property Line6Value As String
    Public Property RateID As Integer

End Class
