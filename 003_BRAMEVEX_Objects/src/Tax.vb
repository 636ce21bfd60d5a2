''' <summary>
''' A tax record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Tax

    Public Property ApplyOrder As Integer
    Public Property ApplyTaxOnlyWithPaymentMethod As Boolean
    Public Property ApplyTaxPaymentMethodID As Integer
    Public Property ApplyTaxWhenFree As Boolean
    Public Property IncludeOtherTaxesInTaxCalculation As Boolean
    Public Property IsPercentage As Boolean
    Public Property TaxAppliedAfterDiscount As Boolean
    Public Property TaxDesc As String
    Public Property TaxID As Integer
    Public Property TaxIncludedInFee As Boolean
    Public Property TaxIncludedInServiceFees As Boolean
    Public Property TaxPerDay As Boolean
    Public Property TaxRate As Decimal

End Class
