''' <summary>
''' A spot near another, with its distance, as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AreaSpotDistance

    Public Property AreaID As Integer
    Public Property AreaSpotID As Integer
    Public Property Distance As Integer
    Public Property SpotNumber As String
    Public Property Status As Integer

End Class
