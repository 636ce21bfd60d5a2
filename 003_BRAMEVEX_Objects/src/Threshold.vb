''' <summary>
''' A threshold record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Threshold

    Public Property ColorHex As String
    Public Property DatastreamID As Integer
    Public Property Name As String
    Public Property Operation As String
    Public Property PercentageValue As Integer
    Public Property ThresholdID As Integer
    Public Property Value As Decimal
    Public Property Value2 As Decimal

End Class
