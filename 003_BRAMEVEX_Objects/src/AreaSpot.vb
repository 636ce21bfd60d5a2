''' <summary>
''' An area spot record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AreaSpot

    Public Property AreaID As Integer
    Public Property AreaSpotID As Integer
    Public Property BlockedBy As String
    Public Property Left As Integer
    Public Property MaxHeight As Integer
    Public Property MaxLength As Integer
    Public Property Notes As String
    Public Property Proximity As Integer
    Public Property SpotNumber As String
    Public Property Status As Integer
    Public Property Top As String

End Class
