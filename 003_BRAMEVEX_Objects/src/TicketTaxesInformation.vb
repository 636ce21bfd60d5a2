''' <summary>
''' A ticket taxes information record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TicketTaxesInformation

    Public Property Amount As Decimal
    Public Property ApplyOrder As Integer
    Public Property TaxID As Integer

End Class
