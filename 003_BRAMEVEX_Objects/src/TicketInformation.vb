''' <summary>
''' A ticket information record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TicketInformation

    Public Property AirlineCode As String
    Public Property AirportCode As String
    Public Property AreaDesc As String
    Public Property AreaID As Integer
    Public Property ArrivalByEmployeeID As Integer
    ''' <summary>
    ''' Every DateTime property in this class is a value type. When unfilled, or after Clear, it
    ''' reads DateTime.MinValue, so "not happened yet" must be tested against that value, not
    ''' against Nothing.
    ''' </summary>
    Public Property ArrivalDateTime As DateTime
    Public Property ArrivalLocationID As Integer
    Public Property CashierEmployeeID As Integer
    Public Property CashierFullName As String
    Public Property CheckInDateTime As DateTime
    ''' <summary>
    ''' Color, make and model each come as an ID, a description, a free-typed text and a New...
    ''' description; the class enforces no rule between these four.
    ''' </summary>
    Public Property ColorDesc As String
    Public Property ColorDescFreeTyping As String
    Public Property ColorID As Integer
    ''' <summary>
    ''' Damages, Services and ParkingCustom stay Nothing until assigned, and Clear puts them back to
    ''' Nothing rather than to empty lists, so callers must check for Nothing before iterating or
    ''' reading them.
    ''' </summary>
    Public Property Damages As List(Of ParkingDamage)
    Public Property DeliveryByEmployeeFullName As String
    Public Property DeliveryByEmployeeID As Integer
    Public Property DeliveryDateTime As DateTime
    Public Property DeliveryLocationID As Integer
    Public Property DriverID As Long
    Public Property DriverNote As String
    Public Property Email As String
    Public Property FlightNumber As String
    Public Property FPP_Number As String
    Public Property FrequentFlyer As String
    Public Property FrequentFlyerAirline As String
    Public Property GarageExit_EmployeeID As Integer
    Public Property GarageExitDateTime As DateTime
    Public Property GarageExitLocationID As Integer
    Public Property GreeterEmployeeFullName As String
    Public Property GreeterEmployeeID As Integer
    ''' <summary>
    ''' GuestFirstName, GuestLastName, GuestName and PostingGuestName are independent fields;
    ''' nothing here derives one from another or keeps them the same.
    ''' </summary>
    Public Property GuestFirstName As String
    Public Property GuestLastName As String
    Public Property GuestName As String
    Public Property GuestTypeDesc As String
    Public Property GuestTypeID As Integer
    Public Property HostedPartyAmount As Decimal
    Public Property HotelGroupCode As String
    Public Property HotelIsCheckedOut As Boolean
    Public Property HotelRegistrationNumber As String
    Public Property HotelRoomNumber As String
    Public Property IsCallInRequest As Boolean
    Public Property IsNewTicket As Boolean
    Public Property IsPaid As Boolean
    Public Property IsRental As Boolean
    Public Property KeyDropDateTime As DateTime
    Public Property KeyPullDateTime As DateTime
    Public Property LastPostedDateTime As DateTime
    Public Property License As String
    Public Property LicenseStateAbbrev As String
    Public Property MakeDesc As String
    Public Property MakeDescFreeTyping As String
    Public Property MakeID As Integer
    Public Property MetaToken As String
    Public Property ModelDesc As String
    Public Property ModelDescFreeTyping As String
    Public Property ModelID As Integer
    Public Property NewColorDesc As String
    Public Property NewMakeDesc As String
    Public Property NewModelDesc As String
    Public Property Notes As String
    Public Property OriginalTicketNumber As String
    Public Property ParkedByEmployeeID As Integer
    Public Property ParkedDateTime As DateTime
    Public Property ParkedSpace As String
    Public Property ParkingCustom As ParkingCustom
    Public Property ParkingFee As Decimal
    ''' <summary>
    ''' ParkingTransID, DriverID, VehicleID and ReservationID are Long while most other IDs are
    ''' Integer. Vehicle.VehicleID is Integer, so copying VehicleID from here into a Vehicle needs a
    ''' range check.
    ''' </summary>
    Public Property ParkingTransID As Long
    Public Property PartyID As Integer
    Public Property Phone As String
    Public Property PlayerCard As String
    Public Property PlayerCardAmount As Decimal
    Public Property PostingGuestName As String
    Public Property RateDesc As String
    Public Property RateID As Integer
    Public Property RateOverrideReason As String
    Public Property RateOverrideUserID As Integer
    Public Property ReparkDateTime As DateTime
    Public Property RequestByEmployeeID As Integer
    Public Property RequestDateTime As DateTime
    Public Property RequestLocationID As Integer
    Public Property RequestPriority As Integer
    Public Property RequestTypeID As Integer
    Public Property ReservationID As Long
    Public Property ReservationNumber As String
    Public Property RetrievalByEmployeeID As Integer
    Public Property RetrievalDateTime As DateTime
    Public Property RetrievalLocationID As Integer
    Public Property ReturnDateTime As DateTime
    Public Property RoomChargeTotal As Decimal
    Public Property Services As List(Of TicketServiceInformation)
    Public Property SystemGuestTypeDesc As String
    Public Property SystemGuestTypeID As Integer
    Public Property TaxAmount As Decimal
    Public Property TicketNumber As String
    Public Property TicketPlayerCard As String
    Public Property TipAmount As Decimal
    ''' <summary>
    ''' The totals and counts are stored as they were filled; no property sums TaxAmount, TipAmount
    ''' or the fees, and the counts are not taken from the Services list. They agree only if whoever
    ''' fills them keeps them so.
    ''' </summary>
    Public Property TotalBilled As Decimal
    Public Property TotalDiscountAmount As Decimal
    Public Property TotalDiscountCount As Integer
    Public Property TotalFee As Decimal
    Public Property TotalServiceAmount As Decimal
    Public Property TotalServiceCount As Integer
    Public Property VehicleDamage As String
    Public Property VehicleID As Long
    Public Property VehicleMileage As String
    Public Property VehicleNote As String
    Public Property VIN As String
    Public Property VIPNumber As String
    Public Property WillCallName As String

    ''' <summary>Sets every property back to its default value.</summary>
    Public Sub Clear()
        ' Walks every public property by reflection, so a property added to the class is reset
        ' with no change here. Properties with an index are skipped because SetValue with no index
        ' arguments cannot set them, and read-only ones are skipped because they have no setter.
        For Each p As Reflection.PropertyInfo In Me.GetType().GetProperties()
            ' Value types get a fresh default instance and reference types get Nothing. For
            ' example, RateID 5 becomes 0, IsPaid True becomes False, a DateTime becomes
            ' DateTime.MinValue, and Notes "x" and the Damages list both become Nothing.
            If p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(Me, If(p.PropertyType.IsValueType, Activator.CreateInstance(p.PropertyType), Nothing), Nothing)
        Next
    End Sub

End Class
