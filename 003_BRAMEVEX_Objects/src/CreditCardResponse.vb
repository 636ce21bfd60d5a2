''' <summary>
''' A credit card response record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CreditCardResponse

    Public Property ResponseID As Integer
    Public Property ResponseXML As String
    Public Property TransactionID As Integer

End Class
