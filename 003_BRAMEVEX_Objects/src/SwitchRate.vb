''' <summary>
''' A rate that a ticket can switch to from RateIDFrom (prk.RetrieveSwitchRates), with the rule
''' that allows it; ConnectionHelper.ConvertToList fills each property from the result column of
''' the same name.
''' </summary>
Public Class SwitchRate

    Public Property RateDesc As String
    Public Property RateIDFrom As Integer
    Public Property RateIDTo As Integer
    Public Property RateSwitchID As Integer
    Public Property RateSwitchName As String

End Class
