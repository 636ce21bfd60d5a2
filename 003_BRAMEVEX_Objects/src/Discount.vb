''' <summary>
''' A discount record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Discount

    Public Property DiscountComplimentaryHours As Decimal
    Public Property DiscountDesc As String
    Public Property DiscountFlatFee As Decimal
    Public Property DiscountGroupID As Integer
    Public Property DiscountID As Integer
    Public Property DiscountPercentage As Decimal
    Public Property DiscountRateID As Integer
    Public Property IsActive As Boolean
    Public Property IsManuallySelectable As Boolean
    Public Property Notes As String
    Public Property RequirePlayerCard As Boolean
    Public Property ScanCode As String
    Public Property ScanNumber As String
    Public Property SelfParkingCode As String
    Public Property ValidHours As Integer

End Class
