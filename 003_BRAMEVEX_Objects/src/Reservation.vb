''' <summary>
''' A reservation record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Reservation

    Public Property Airline As String
    Public Property AirlineDeparture As String
    ''' <summary>
    ''' ArrivalDateTime, BookedDateTime, ReservationDate and ReturnDate have no initializer, so an
    ''' unset one holds DateTime.MinValue, which is earlier than SQL Server's datetime type allows.
    ''' </summary>
    Public Property ArrivalDateTime As DateTime
    Public Property BarCode As String
    Public Property BookedDateTime As DateTime
    ''' <summary>
    ''' CCExpDate is text rather than a DateTime, so nothing here parses or checks its format.
    ''' </summary>
    Public Property CCExpDate As String
    Public Property CCNumber As String
    Public Property CCToken As String
    Public Property ColorID As Integer
    Public Property CompanyID As Long
    Public Property CompanyName As String
    Public Property CustomerEmailAddress As String
    Public Property CustomerFirstName As String
    Public Property CustomerLastName As String
    Public Property CustomerTitle As String
    Public Property DriverID As Long
    Public Property FlightNumber As String
    Public Property FlightNumberDeparture As String
    Public Property FrequentFlyerFirstName As String
    Public Property FrequentFlyerLastName As String
    Public Property FrequentFlyerNumber As String
    Public Property IsPrePaid As Boolean
    Public Property IsSynced As Boolean
    Public Property License As String
    Public Property LicenseStateAbbrev As String
    ''' <summary>
    ''' LotID is a String, unlike the numeric IDs around it, so comparing it with them needs a
    ''' conversion.
    ''' </summary>
    Public Property LotID As String
    Public Property MakeID As Integer
    ''' <summary>
    ''' CompanyID, DriverID, ReservationID and VehicleID each have a Master counterpart of the same
    ''' Long type; nothing here links a pair.
    ''' </summary>
    Public Property MasterCompanyID As Long
    Public Property MasterDriverID As Long
    Public Property MasterReservationID As Long
    Public Property MasterVehicleID As Long
    Public Property ModelID As Integer
    Public Property ParkingTransID As Long
    Public Property PrePaidAmount As Decimal
    Public Property ReservationDate As DateTime
    Public Property ReservationID As Long
    Public Property ReservationNumber As String
    Public Property ReturnDate As DateTime
    Public Property SpecialRateID As Integer
    Public Property Status As String
    Public Property VehicleID As Long

End Class
