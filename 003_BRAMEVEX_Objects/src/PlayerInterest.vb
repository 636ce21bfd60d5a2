''' <summary>
''' A player interest record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class PlayerInterest

    Public Property InterestNumber As String
    Public Property OvernightRateID As Integer
    Public Property PlayerInterestDesc As String
    Public Property PlayerInterestID As Integer
    Public Property TransientRateID As Integer

End Class
