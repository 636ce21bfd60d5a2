''' <summary>
''' A vehicle color record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class VehicleColor

    Public Property ColorDesc As String
    Public Property ColorHex As String
    Public Property ColorID As Integer
    Public Property LabelColorHex As String

End Class
