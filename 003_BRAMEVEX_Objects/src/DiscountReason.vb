''' <summary>
''' A discount reason record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DiscountReason

    Public Property DiscountReasonDesc As String
    Public Property DiscountReasonID As Integer

End Class
