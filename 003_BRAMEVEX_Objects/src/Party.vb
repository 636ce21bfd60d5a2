''' <summary>
''' A party record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Party

    Public Property EndDateTime As String
    Public Property HostedAmount As Decimal
    Public Property Notes As String
    Public Property PartyDesc As String
    Public Property PartyID As Integer
    Public Property RateID As Integer
    Public Property Size As Integer
    Public Property StartDateTime As String

End Class
