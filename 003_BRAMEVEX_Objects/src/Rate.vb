''' <summary>
''' A rate record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' The day schedule IDs and DefaultDiscountID start at Integer.MinValue, which RatesDAL leaves
''' off as unset; the valid dates, always sent, start at SQL Server's datetime minimum.
''' </summary>
Public Class Rate

    Public Property AddFreeDays As Integer
    Public Property AllowMileage As Boolean
    ''' <summary>
    ''' Holds a nested AriaDisplayRate object, which is Nothing until assigned.
    ''' </summary>
    Public Property AriaDisplayRate As AriaDisplayRate
    Public Property ChargeEveryXHours As Integer
    Public Property CompAllRevenue As Integer
    ''' <summary>
    ''' Starts at Integer.MinValue (-2147483648) rather than the usual 0, so an ID of 0 stays
    ''' distinct from the unset marker; code testing for unset must compare with Integer.MinValue,
    ''' not with 0.
    ''' </summary>
    Public Property DefaultDiscountID As Integer = Integer.MinValue
    Public Property EveryDays As Integer
    Public Property FridayRateScheduleID As Integer = Integer.MinValue
    Public Property IsAllowAutoChangeRate As Boolean
    Public Property IsAllowFreeDays As Boolean
    Public Property IsAllowTicketRange As Boolean
    Public Property IsEnabled As Boolean
    Public Property IsEventRate As Boolean
    Public Property IsManuallySelectable As Boolean
    Public Property IsRestrictFrontPrinting As Boolean
    Public Property MaximumCharge As Decimal
    Public Property MaximumDays As Integer
    Public Property MinimumCharge As Decimal
    Public Property MondayRateScheduleID As Integer = Integer.MinValue
    Public Property Notes As String
    Public Property NumberOfReceipts As Integer
    Public Property OpenCashDrawer As Boolean
    Public Property OpenCashDrawerForNonCashPayment As Boolean
    Public Property OpenCashDrawerWhenFree As Boolean
    Public Property PlayerCardRanking As String
    Public Property PostingBucketNumber As Integer
    Public Property PreventPlayerCardFromChangingRate As Integer
    Public Property PrintReceiptWhenFree As Boolean
    Public Property PromoteAfterMinutes As Integer
    Public Property RateDesc As String
    Public Property RateID As Integer
    ''' <summary>
    ''' RateSchedules, RateScheduleTimeframes and Taxes have no initializer, so each is Nothing
    ''' until assigned; code must create the list before adding to it.
    ''' </summary>
    Public Property RateSchedules As List(Of RateSchedule)
    Public Property RateScheduleTimeframes As List(Of RateScheduleTimeframe)
    Public Property RequestPriority As Integer
    Public Property RequireMemberCard As Integer
    Public Property RespectTaxesOrder As Boolean
    Public Property SaturdayRateScheduleID As Integer = Integer.MinValue
    Public Property SundayRateScheduleID As Integer = Integer.MinValue
    Public Property Taxes As List(Of Tax)
    Public Property ThursdayRateScheduleID As Integer = Integer.MinValue
    Public Property TicketEnd As String
    Public Property TicketStart As String
    Public Property TuesdayRateScheduleID As Integer = Integer.MinValue
    Public Property UseOriginalRateBeforeSwitch As Boolean
    ''' <summary>
    ''' UseValidDates is a separate flag, and nothing in this class ties it to ValidStartDateTime or
    ''' ValidEndDateTime.
    ''' </summary>
    Public Property UseValidDates As Boolean
    ''' <summary>
    ''' DateTime's own default lies before SQL Server's datetime minimum, so leaving these at New
    ''' DateTime would give an out-of-range datetime value; SqlDateTime.MinValue.Value is the
    ''' earliest value that type accepts.
    ''' </summary>
    Public Property ValidEndDateTime As DateTime = System.Data.SqlTypes.SqlDateTime.MinValue.Value
    Public Property ValidStartDateTime As DateTime = System.Data.SqlTypes.SqlDateTime.MinValue.Value
    Public Property WednesdayRateScheduleID As Integer = Integer.MinValue

End Class
