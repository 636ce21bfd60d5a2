''' <summary>
''' A fronting area record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class FrontingArea

    Public Property AreaID As Integer
    Public Property FrontsWaiting As Integer
    Public Property GroupAMinutes As Integer
    Public Property GroupAValets As Integer
    Public Property GroupBMinutes As Integer
    Public Property GroupBValets As Integer
    Public Property GroupCMinutes As Integer
    Public Property GroupCValets As Integer
    Public Property ValetsLoggedIn As Integer

End Class
