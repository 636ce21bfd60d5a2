''' <summary>
''' A data stream parameter record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DataStreamParameter

    Public Property DataStreamID As Integer
    Public Property ParameterName As String
    Public Property ParameterType As String
    Public Property ParameterValue As String

End Class
