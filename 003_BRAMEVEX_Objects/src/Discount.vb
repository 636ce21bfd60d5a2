''' <summary>
''' A discount record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' The amounts and DiscountRateID start at the MinValue that DiscountsDAL leaves off as unset.
''' </summary>
Public Class Discount

    Public Property DiscountComplimentaryHours As Decimal = Decimal.MinValue
    Public Property DiscountDesc As String
    Public Property DiscountFlatFee As Decimal = Decimal.MinValue
    Public Property DiscountGroupID As Integer
    Public Property DiscountID As Integer
    Public Property DiscountPercentage As Decimal = Decimal.MinValue
    Public Property DiscountRateID As Integer = Integer.MinValue
    Public Property IsActive As Boolean
    Public Property IsManuallySelectable As Boolean
    Public Property Notes As String
    Public Property RequirePlayerCard As Boolean
    Public Property ScanCode As String
    Public Property ScanNumber As String
    Public Property SelfParkingCode As String
    Public Property ValidHours As Integer

End Class
