''' <summary>
''' A ticket discount information record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TicketDiscountInformation

    ''' <summary>
    ''' Decimal keeps amounts as exact base-10 values, so cents never drift the way Double would; an
    ''' amount that is never filled reads as 0.
    ''' </summary>
    Public Property ActualAmount As Decimal
    Public Property Cash_TransactionID As Integer
    ''' <summary>
    ''' The transaction IDs differ in width: Comp, Eftpos and Posting are Long, while Cash,
    ''' CreditCard, MobilePayment and PlayerCard are Integer, so copying an ID above Int32.MaxValue
    ''' between them overflows.
    ''' </summary>
    Public Property Comp_TransactionID As Long
    Public Property ConfigComplimentaryHours As Integer
    Public Property ConfigFlatFee As Decimal
    Public Property ConfigPercentage As Decimal
    Public Property ConfigRateID As Integer
    Public Property CostCenter As String
    Public Property CostCenterDescription As String
    Public Property CreditCard_TransactionID As Integer
    Public Property CustomerMRN As String
    Public Property DiscountDesc As String
    Public Property DiscountGroupID As Integer
    Public Property DiscountID As Integer
    Public Property DiscountIssueID As Integer
    Public Property DiscountNumber As String
    Public Property DiscountReasonFreeText As String
    Public Property DiscountReasonID As Integer
    Public Property DiscountSoldPrintedID As Long
    Public Property Eftpos_TransactionID As Long
    Public Property IsFromOnlineValidations As Boolean
    Public Property MobilePayment_TransactionID As Integer
    Public Property Notes As String
    Public Property PlayerCard_TransactionID As Integer
    Public Property Posting_TransactionID As Long
    ''' <summary>
    ''' DateTime is a value type, so an unfilled value holds DateTime.MinValue, never Nothing.
    ''' </summary>
    Public Property RecordedDatetime As DateTime
    Public Property RecordedUserID As Integer
    Public Property ScanNumber As String

End Class
