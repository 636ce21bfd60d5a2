''' <summary>
''' A printed validation code of a sold batch as the DAL reads it; ConnectionHelper.ConvertToList
''' fills each property from the result column of the same name.
''' </summary>
Public Class DiscountSoldPrinted

    Public Property DiscountIssueID As Integer
    Public Property DiscountSoldPrintedID As Long
    Public Property HexCode As String
    Public Property PrintedCount As Integer
    Public Property SequentialNumber As String

End Class
