Public Class DiscountSoldPrinted
End Class
