''' <summary>
''' A contract parker payments record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ContractParkerPayments

    Public Property CashTransactionID As Integer
    Public Property Comments As String
    Public Property ContractParkerID As Long
    Public Property ContractParkerPaymentID As Long
    Public Property CreditTransactionID As Integer
    Public Property NewValidThroughDate As DateTime
    Public Property PaidDateTime As DateTime
    Public Property SubTotal As Decimal
    Public Property Taxes As Decimal

End Class
