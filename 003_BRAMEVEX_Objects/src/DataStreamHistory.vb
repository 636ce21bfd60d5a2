''' <summary>
''' A data stream history record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DataStreamHistory

    Public Property DataStreamID As Long
    Public Property ForceUpdate As Boolean
    Public Property LocationID As Integer
    Public Property ParametersUsed As String
    Public Property RetrievedDateTime As DateTime
    Public Property Value As Decimal

End Class
