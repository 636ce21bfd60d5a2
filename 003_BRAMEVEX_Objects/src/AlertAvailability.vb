''' <summary>
''' An alert availability record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AlertAvailability

    Public Property AlertAvailabilityID As Integer
    Public Property FridayEnd As String
    Public Property FridayStart As String
    Public Property MondayEnd As String
    Public Property MondayStart As String
    Public Property SaturdayEnd As String
    Public Property SaturdayStart As String
    Public Property SundayEnd As String
    Public Property SundayStart As String
    Public Property ThursdayEnd As String
    Public Property ThursdayStart As String
    Public Property TuesdayEnd As String
    Public Property TuesdayStart As String
    Public Property UserID As Integer
    Public Property WednesdayEnd As String
    Public Property WednesdayStart As String

End Class
