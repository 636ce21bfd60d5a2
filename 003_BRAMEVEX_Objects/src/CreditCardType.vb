''' <summary>
''' A credit card type record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CreditCardType

    Public Property BINEnd As Integer
    Public Property BINStart As Integer
    Public Property CreditCardTypeDesc As String
    Public Property CreditCardTypeID As Integer
    Public Property IsActive As Boolean

End Class
