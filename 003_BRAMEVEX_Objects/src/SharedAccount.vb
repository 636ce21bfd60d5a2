''' <summary>
''' A shared account record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class SharedAccount

    Public Property AccessTimeZoneID As Integer
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property City As String
    Public Property DoNotUseTimeZone As Boolean
    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property MaximumConcurrentVehiclesOnProperty As Integer
    Public Property Phone As String
    Public Property SharedAccountDesc As String
    Public Property SharedAccountID As Integer
    Public Property StateAbbrev As String
    Public Property ZipCode As String

End Class
