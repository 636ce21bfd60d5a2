''' <summary>
''' A data stream record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DataStream

    Public Property DataStreamDesc As String
    Public Property DataStreamFormula As String
    Public Property DataStreamID As Integer
    Public Property DataStreamMethodName As String
    Public Property DataStreamName As String
    Public Property LocationID As Integer
    Public Property Parameters As List(Of DataStreamParameter)
    Public Property PropertyID As Integer
    Public Property RetrievedDateTime As DateTime
    Public Property UserID As Integer
    Public Property Value As Decimal

End Class
