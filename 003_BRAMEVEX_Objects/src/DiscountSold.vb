''' <summary>
''' A discount sold record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' The IDs and numbers start at the Integer.MinValue that DiscountsDAL leaves off as unset;
''' SoldDateTime, always sent, starts at SQL Server's datetime minimum.
''' </summary>
Public Class DiscountSold

    Public Property AllowMultipleUse As Boolean
    Public Property DiscountCompanyID As Integer = Integer.MinValue
    Public Property DiscountID As Integer = Integer.MinValue
    Public Property DiscountIssueID As Integer
    Public Property ExpirationDateTime As DateTime
    Public Property IsActive As Boolean
    Public Property MaxNumOfUsages As Integer
    Public Property NonSequentialCount As Integer = Integer.MinValue
    Public Property Notes As String
    Public Property SequentialNumberEnd As Integer = Integer.MinValue
    Public Property SequentialNumberPrefix As String
    Public Property SequentialNumberStart As Integer = Integer.MinValue
    Public Property SoldByUserID As Integer
    Public Property SoldDateTime As DateTime = System.Data.SqlTypes.SqlDateTime.MinValue.Value
    Public Property UseSequentialRange As Boolean
    Public Property ValidDays As String
    Public Property ValidEndTime As String
    Public Property ValidGuestTypes As String
    Public Property ValidStartTime As String

End Class
