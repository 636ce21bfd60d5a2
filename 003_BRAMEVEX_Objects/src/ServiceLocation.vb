''' <summary>
''' Plain holder of a service location's ID and description; no logic.
''' </summary>
Public Class ServiceLocation

    Public Property ServiceLocationDesc As String
    Public Property ServiceLocationID As Integer

End Class
