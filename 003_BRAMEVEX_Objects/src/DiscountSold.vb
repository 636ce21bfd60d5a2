''' <summary>
''' A discount sold record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DiscountSold

    Public Property AllowMultipleUse As Boolean
    Public Property DiscountCompanyID As Integer
    Public Property DiscountID As Integer
    Public Property DiscountIssueID As Integer
    Public Property ExpirationDateTime As DateTime
    Public Property IsActive As Boolean
    Public Property MaxNumOfUsages As Integer
    Public Property NonSequentialCount As Integer
    Public Property Notes As String
    Public Property SequentialNumberEnd As Integer
    Public Property SequentialNumberPrefix As String
    Public Property SequentialNumberStart As Integer
    Public Property SoldByUserID As Integer
    Public Property SoldDateTime As DateTime
    Public Property UseSequentialRange As Boolean
    Public Property ValidDays As String
    Public Property ValidEndTime As String
    Public Property ValidGuestTypes As String
    Public Property ValidStartTime As String

End Class
