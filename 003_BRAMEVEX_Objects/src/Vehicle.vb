''' <summary>
''' A vehicle record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Vehicle

    Public Property ColorID As Integer
    Public Property Drivers As List(Of Driver)
    Public Property IsRental As Boolean
    Public Property License As String
    Public Property LicenseStateAbbrev As String
    Public Property MakeID As Integer
    Public Property MasterVehicleID As Long
    Public Property ModelID As Integer
    Public Property NewColorDesc As String
    Public Property NewMakeDesc As String
    Public Property NewModelDesc As String
    Public Property Notes As String
    Public Property VehicleID As Integer
    Public Property VIN As String

End Class
