''' <summary>
''' A vehicle make record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class VehicleMake

    Public Property ImageFileName As String
    Public Property MakeDesc As String
    Public Property MakeID As Integer

End Class
