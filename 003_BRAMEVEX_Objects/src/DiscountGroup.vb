''' <summary>
''' A discount group record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DiscountGroup

    Public Property DiscountGroupDesc As String
    Public Property DiscountGroupID As Integer

End Class
