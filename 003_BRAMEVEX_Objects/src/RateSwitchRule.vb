''' <summary>
''' A rate switch rule record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class RateSwitchRule

    Public Property BeginDateTime As DateTime
    Public Property DaysOrHours As String
    Public Property EndDateTime As DateTime
    Public Property IsActive As Boolean
    Public Property LastDay As Boolean
    Public Property NextDay As Boolean
    Public Property [Operator] As String
    Public Property RateIDFrom As Integer
    Public Property RateIDTo As Integer
    Public Property RateSwitchDescription As String
    Public Property RateSwitchID As Integer
    Public Property RateSwitchName As String
    Public Property RateSwitchType As String
    Public Property RateSwitchValue1 As String
    Public Property RateSwitchValue2 As String
    Public Property UseCheckoutDate As Boolean
    Public Property ValidDays As String

End Class
