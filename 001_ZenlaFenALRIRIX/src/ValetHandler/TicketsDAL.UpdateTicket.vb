' Saves an edited valet ticket by mapping each field of a TicketInformation onto a parameter of
' the val.UpdateTicket stored procedure, then running the command through GetDataSetFromCommand.
' Field by field, zero, negative, empty or unusable values are turned into NULLs. The update
' counts as successful only when the result holds a first table with at least one row. Only after
' that does the method save the ticket's ParkingCustom record through ParkingCustomDAL and its
' damage list through AddOrDeleteTicketDamages, each in its own Try so their failures are logged
' without changing the result. Errors raised while building or running the command are logged
' through _log and become a False return instead of reaching the caller.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CommonUtilities
Imports CommonUtilities.DBHelper
Imports CommonUtilities.Enums
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
    Partial Public Class TicketsDAL
        Inherits GenericDALv2(Of TicketInformation)

#Region "Update Methods"

        ''' <summary>
        ''' Returns True only when the procedure hands back at least one row; False covers an empty
        ''' result, no result, or any caught exception. UserName goes straight to the procedure,
        ''' CheckEmployeeTime adds a flag parameter only when True, and a non-empty ConnectionString
        ''' gives the command its own connection. The Ticket argument is changed in place: its
        ''' free-typed vehicle descriptions may be overwritten and its ParkingCustom receives the
        ''' ParkingTransID.
        ''' </summary>
        Public Function UpdateTicket(ByVal Ticket As TicketInformation, Optional ByVal UserName As String = "",
                                     Optional ByVal CheckEmployeeTime As Boolean = False, Optional ByVal ConnectionString As String = "") As Boolean
            ' Stays False on every path except the one where the first result table has rows.
            Dim bSuccess As Boolean = False
            ' Declared outside the Try so the Finally block can reach it; it is still Nothing
            ' there if the constructor throws.
            Dim SQLcmd As SqlCommand

            Try
                ' The command names the stored procedure only; a connection is attached further
                ' down, and only when a ConnectionString is given.
                SQLcmd = New SqlCommand("val.UpdateTicket")
                SQLcmd.CommandType = CommandType.StoredProcedure
                SQLcmd.Parameters.Clear()
                ' ParkingTransID and TicketNumber are sent without any check; each optional field
                ' after them is mapped to NULL or a value by its own rule.
                SQLcmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = Ticket.ParkingTransID
                SQLcmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar, 13).Value = Ticket.TicketNumber
                ' An empty or missing original number falls back to the current TicketNumber, so
                ' this parameter never goes out empty on that account; a ticket numbered "A1" with
                ' no original sends "A1" here too, after CheckSqlString.
                If Not String.IsNullOrEmpty(Ticket.OriginalTicketNumber) Then
                    SQLcmd.Parameters.Add("@OriginalTicketNumber", SqlDbType.NVarChar, 13).Value = CheckSqlString(Ticket.OriginalTicketNumber)
                Else
                    SQLcmd.Parameters.Add("@OriginalTicketNumber", SqlDbType.NVarChar, 13).Value = CheckSqlString(Ticket.TicketNumber)
                End If

                ' Reservation IDs of zero or below mean no reservation and are stored as NULL.
                If Ticket.ReservationID <= 0 Then
                    SQLcmd.Parameters.Add("@ReservationID", SqlDbType.BigInt).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@ReservationID", SqlDbType.BigInt).Value = Ticket.ReservationID
                End If

                ' Zero and Long.MinValue are both treated as unset and sent as NULL; any other
                ' value, negative ones included, is passed through. DriverID and GuestTypeID below
                ' use the same two-value test.
                If Ticket.VehicleID <> 0 And Not Ticket.VehicleID.Equals(Long.MinValue) Then
                    SQLcmd.Parameters.Add("@VehicleID", SqlDbType.BigInt).Value = Ticket.VehicleID
                Else
                    SQLcmd.Parameters.Add("@VehicleID", SqlDbType.BigInt).Value = DBNull.Value
                End If

                ' Empty or Nothing damage text becomes NULL rather than an empty string.
                If Not String.IsNullOrEmpty(Ticket.VehicleDamage) Then
                    SQLcmd.Parameters.Add("@VehicleDamage", SqlDbType.NVarChar, 200).Value = Ticket.VehicleDamage
                Else
                    SQLcmd.Parameters.Add("@VehicleDamage", SqlDbType.NVarChar, 200).Value = DBNull.Value
                End If
                If Ticket.DriverID <> 0 And Not Ticket.DriverID.Equals(Long.MinValue) Then
                    SQLcmd.Parameters.Add("@DriverID", SqlDbType.BigInt).Value = Ticket.DriverID
                Else
                    SQLcmd.Parameters.Add("@DriverID", SqlDbType.BigInt).Value = DBNull.Value
                End If

                If Ticket.GuestTypeID <> 0 And Not Ticket.GuestTypeID.Equals(Long.MinValue) Then
                    SQLcmd.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = Ticket.GuestTypeID
                Else
                    SQLcmd.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = DBNull.Value
                End If

                ' Most date fields in this method follow this two-step rule: an empty date goes
                ' out as NULL, and a set date is sent only if IsValidSqlDateTime accepts it,
                ' otherwise NULL. SqlDbType.DateTime only holds 1753-01-01 through 9999-12-31, so
                ' a value such as DateTime.MinValue, 0001-01-01, cannot be stored in that type.
                If IsEmptyDotNetDateTime(Ticket.ArrivalDateTime) Then
                    SQLcmd.Parameters.Add("@ArrivalDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.ArrivalDateTime) Then
                        SQLcmd.Parameters.Add("@ArrivalDateTime", SqlDbType.DateTime).Value = Ticket.ArrivalDateTime
                    Else
                        SQLcmd.Parameters.Add("@ArrivalDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                ' Only positive location IDs are sent; zero and negatives become NULL.
                If Ticket.ArrivalLocationID > 0 And Not Ticket.ArrivalLocationID.Equals(Long.MinValue) Then
                    SQLcmd.Parameters.Add("@ArrivalLocationID", SqlDbType.Int).Value = Ticket.ArrivalLocationID
                Else
                    SQLcmd.Parameters.Add("@ArrivalLocationID", SqlDbType.Int).Value = DBNull.Value
                End If

                ' Most ID fields from here on, apart from those passed through CheckSqlInt, use a
                ' simpler rule than the vehicle and driver IDs: a value above zero is sent, zero
                ' or below becomes NULL.
                If Ticket.ArrivalByEmployeeID > 0 Then
                    SQLcmd.Parameters.Add("@ArrivalBy_EmployeeID", SqlDbType.Int).Value = Ticket.ArrivalByEmployeeID
                Else
                    SQLcmd.Parameters.Add("@ArrivalBy_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                End If
                If IsEmptyDotNetDateTime(Ticket.ParkedDateTime) Then
                    SQLcmd.Parameters.Add("@ParkedDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.ParkedDateTime) Then
                        SQLcmd.Parameters.Add("@ParkedDateTime", SqlDbType.DateTime).Value = Ticket.ParkedDateTime
                    Else
                        SQLcmd.Parameters.Add("@ParkedDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If Ticket.ParkedByEmployeeID > 0 Then
                    SQLcmd.Parameters.Add("@ParkedBy_EmployeeID", SqlDbType.Int).Value = Ticket.ParkedByEmployeeID
                Else
                    SQLcmd.Parameters.Add("@ParkedBy_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                End If
                If Ticket.AreaID > 0 Then
                    SQLcmd.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = Ticket.AreaID
                Else
                    SQLcmd.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = DBNull.Value
                End If
                ' Sent without a null check: when a string property is Nothing, ADO.NET treats the
                ' parameter as not supplied, so the procedure's default for it is used, and the
                ' call raises an error if it has none. Several other plain string fields below are
                ' passed the same way.
                SQLcmd.Parameters.Add("@ParkedSpace", SqlDbType.NVarChar, 50).Value = Ticket.ParkedSpace

                If IsEmptyDotNetDateTime(Ticket.ReturnDateTime) Then
                    SQLcmd.Parameters.Add("@ReturnDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.ReturnDateTime) Then
                        SQLcmd.Parameters.Add("@ReturnDateTime", SqlDbType.DateTime).Value = Ticket.ReturnDateTime
                    Else
                        SQLcmd.Parameters.Add("@ReturnDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If IsEmptyDotNetDateTime(Ticket.RequestDateTime) Then
                    SQLcmd.Parameters.Add("@RequestDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.RequestDateTime) Then
                        SQLcmd.Parameters.Add("@RequestDateTime", SqlDbType.DateTime).Value = Ticket.RequestDateTime
                    Else
                        SQLcmd.Parameters.Add("@RequestDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If Ticket.RequestLocationID <= 0 Then
                    SQLcmd.Parameters.Add("@RequestLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RequestLocationID", SqlDbType.Int).Value = Ticket.RequestLocationID
                End If
                If Ticket.RequestByEmployeeID <= 0 Then
                    SQLcmd.Parameters.Add("@RequestBy_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RequestBy_EmployeeID", SqlDbType.Int).Value = Ticket.RequestByEmployeeID
                End If
                If IsEmptyDotNetDateTime(Ticket.RetrievalDateTime) Then
                    SQLcmd.Parameters.Add("@RetrievalDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.RetrievalDateTime) Then
                        SQLcmd.Parameters.Add("@RetrievalDateTime", SqlDbType.DateTime).Value = Ticket.RetrievalDateTime
                    Else
                        SQLcmd.Parameters.Add("@RetrievalDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If Ticket.RetrievalLocationID <= 0 Then
                    SQLcmd.Parameters.Add("@RetrievalLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RetrievalLocationID", SqlDbType.Int).Value = Ticket.RetrievalLocationID
                End If
                If Ticket.RetrievalByEmployeeID <= 0 Then
                    SQLcmd.Parameters.Add("@RetrievalBy_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RetrievalBy_EmployeeID", SqlDbType.Int).Value = Ticket.RetrievalByEmployeeID
                End If
                If Ticket.RateID <= 0 Then
                    SQLcmd.Parameters.Add("@RateID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RateID", SqlDbType.Int).Value = Ticket.RateID
                End If
                If Ticket.RateOverrideUserID <= 0 Then
                    SQLcmd.Parameters.Add("@RateOverride_UserID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RateOverride_UserID", SqlDbType.Int).Value = Ticket.RateOverrideUserID
                End If
                ' Empty reasons become NULL; with no size given, ADO.NET sizes this NVarChar
                ' parameter from the value it receives.
                If String.IsNullOrEmpty(Ticket.RateOverrideReason) Then
                    SQLcmd.Parameters.Add("@RateOverride_Reason", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RateOverride_Reason", SqlDbType.NVarChar).Value = Ticket.RateOverrideReason
                End If
                ' Counts, money amounts and the flags that follow are sent exactly as held on the
                ' ticket, with no mapping of zero to NULL, so a zero amount is stored as zero.
                SQLcmd.Parameters.Add("@TotalServiceCount", SqlDbType.Int).Value = Ticket.TotalServiceCount
                SQLcmd.Parameters.Add("@TotalServiceAmount", SqlDbType.Money).Value = Ticket.TotalServiceAmount
                SQLcmd.Parameters.Add("@TotalDiscountCount", SqlDbType.Int).Value = Ticket.TotalDiscountCount
                SQLcmd.Parameters.Add("@TotalDiscountAmount", SqlDbType.Money).Value = Ticket.TotalDiscountAmount
                SQLcmd.Parameters.Add("@HostedPartyAmount", SqlDbType.Money).Value = Ticket.HostedPartyAmount
                SQLcmd.Parameters.Add("@PlayerCardAmount", SqlDbType.Money).Value = Ticket.PlayerCardAmount
                SQLcmd.Parameters.Add("@ParkingFee", SqlDbType.Money).Value = Ticket.ParkingFee
                SQLcmd.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = Ticket.TaxAmount
                SQLcmd.Parameters.Add("@TipAmount", SqlDbType.Money).Value = Ticket.TipAmount
                SQLcmd.Parameters.Add("@TotalFee", SqlDbType.Money).Value = Ticket.TotalFee
                SQLcmd.Parameters.Add("@TotalBilled", SqlDbType.Money).Value = Ticket.TotalBilled
                SQLcmd.Parameters.Add("@HotelIsCheckedOut", SqlDbType.Bit).Value = Ticket.HotelIsCheckedOut
                SQLcmd.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar, 50).Value = Ticket.HotelRoomNumber
                SQLcmd.Parameters.Add("@HotelRegistrationNumber", SqlDbType.NVarChar).Value = Ticket.HotelRegistrationNumber
                SQLcmd.Parameters.Add("@HotelGroupCode", SqlDbType.NVarChar).Value = Ticket.HotelGroupCode
                SQLcmd.Parameters.Add("@RoomChargeTotal", SqlDbType.Money).Value = Ticket.RoomChargeTotal

                If IsEmptyDotNetDateTime(Ticket.LastPostedDateTime) Then
                    SQLcmd.Parameters.Add("@LastPostedDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.LastPostedDateTime) Then
                        SQLcmd.Parameters.Add("@LastPostedDateTime", SqlDbType.DateTime).Value = Ticket.LastPostedDateTime
                    Else
                        SQLcmd.Parameters.Add("@LastPostedDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If Ticket.PartyID <= 0 Then
                    SQLcmd.Parameters.Add("@PartyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@PartyID", SqlDbType.Int).Value = Ticket.PartyID
                End If
                SQLcmd.Parameters.Add("@IsPaid", SqlDbType.Bit).Value = Ticket.IsPaid
                If IsEmptyDotNetDateTime(Ticket.DeliveryDateTime) Then
                    SQLcmd.Parameters.Add("@DeliveryDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.DeliveryDateTime) Then
                        SQLcmd.Parameters.Add("@DeliveryDateTime", SqlDbType.DateTime).Value = Ticket.DeliveryDateTime
                    Else
                        SQLcmd.Parameters.Add("@DeliveryDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If Ticket.DeliveryByEmployeeID <= 0 Then
                    SQLcmd.Parameters.Add("@DeliveryBy_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@DeliveryBy_EmployeeID", SqlDbType.Int).Value = Ticket.DeliveryByEmployeeID
                End If
                If Ticket.DeliveryLocationID <= 0 Then
                    SQLcmd.Parameters.Add("@DeliveryLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@DeliveryLocationID", SqlDbType.Int).Value = Ticket.DeliveryLocationID
                End If
                ' Unlike the other dates, CheckInDateTime has no empty-date step;
                ' IsValidSqlDateTime alone decides between the value and NULL.
                If IsValidSqlDateTime(Ticket.CheckInDateTime) Then
                    SQLcmd.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = Ticket.CheckInDateTime
                Else
                    SQLcmd.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = DBNull.Value
                End If
                ' The check-out time is always sent as NULL, whatever the ticket holds.
                SQLcmd.Parameters.Add("@CheckOutDateTime", SqlDbType.DateTime).Value = DBNull.Value
                If Ticket.RequestTypeID <= 0 Then
                    SQLcmd.Parameters.Add("@RequestTypeID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@RequestTypeID", SqlDbType.Int).Value = Ticket.RequestTypeID
                End If
                If Ticket.CashierEmployeeID <= 0 Then
                    SQLcmd.Parameters.Add("@Cashier_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@Cashier_EmployeeID", SqlDbType.Int).Value = Ticket.CashierEmployeeID
                End If
                ' UserName defaults to an empty string, so the procedure gets an empty name rather
                ' than NULL when the caller gives none.
                SQLcmd.Parameters.Add("@UserName", SqlDbType.NVarChar).Value = UserName
                SQLcmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 4000).Value = Ticket.Notes
                SQLcmd.Parameters.Add("@DriverNote", SqlDbType.NVarChar, 2000).Value = Ticket.DriverNote
                ' Make, model and color IDs go through CheckSqlInt instead of the zero-or-below
                ' rule used for the other IDs.
                SQLcmd.Parameters.Add("@ModelID", SqlDbType.BigInt).Value = CheckSqlInt(Ticket.ModelID)
                SQLcmd.Parameters.Add("@MakeID", SqlDbType.BigInt).Value = CheckSqlInt(Ticket.MakeID)
                SQLcmd.Parameters.Add("@ColorID", SqlDbType.BigInt).Value = CheckSqlInt(Ticket.ColorID)
                ' When neither a stored vehicle nor a catalog model is chosen (both IDs below 1),
                ' the displayed model description is copied into the free-typed field so that text
                ' is what gets saved. For example, VehicleID 0, ModelID 0 and ModelDesc "Custom"
                ' give ModelDescFreeTyping "Custom". This writes to the caller's Ticket, and it
                ' must stay before the free-typing parameters read these fields.
                If Ticket.VehicleID < 1 And Ticket.ModelID < 1 Then
                    Ticket.ModelDescFreeTyping = Ticket.ModelDesc
                End If
                ' The make and color descriptions follow the same rule, each checked against its
                ' own ID together with VehicleID.
                If Ticket.VehicleID < 1 And Ticket.MakeID < 1 Then
                    Ticket.MakeDescFreeTyping = Ticket.MakeDesc
                End If
                If Ticket.VehicleID < 1 And Ticket.ColorID < 1 Then
                    Ticket.ColorDescFreeTyping = Ticket.ColorDesc
                End If
                SQLcmd.Parameters.Add("@MakeDescFreeTyping", SqlDbType.NVarChar, 50).Value = CheckSqlString(Ticket.MakeDescFreeTyping)
                SQLcmd.Parameters.Add("@ModelDescFreeTyping", SqlDbType.NVarChar, 50).Value = CheckSqlString(Ticket.ModelDescFreeTyping)
                SQLcmd.Parameters.Add("@ColorDescFreeTyping", SqlDbType.NVarChar, 50).Value = CheckSqlString(Ticket.ColorDescFreeTyping)

                ' When CheckEmployeeTime is False the parameter is left out altogether rather than
                ' sent as False, so the procedure's own default for it governs.
                If CheckEmployeeTime Then
                    SQLcmd.Parameters.Add("@CheckEmployeeTime", SqlDbType.Bit).Value = True
                End If
                If IsEmptyDotNetDateTime(Ticket.ReparkDateTime) Then
                    SQLcmd.Parameters.Add("@ReparkDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.ReparkDateTime) Then
                        SQLcmd.Parameters.Add("@ReparkDateTime", SqlDbType.DateTime).Value = Ticket.ReparkDateTime
                    Else
                        SQLcmd.Parameters.Add("@ReparkDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                ' Guest name, flight, airline, airport, will-call and mileage strings are passed
                ' as they stand, so the Nothing rule noted for ParkedSpace applies to them as
                ' well.
                SQLcmd.Parameters.Add("@PostingGuestName", SqlDbType.NVarChar).Value = Ticket.PostingGuestName
                SQLcmd.Parameters.Add("@IsCallInRequest", SqlDbType.Bit).Value = Ticket.IsCallInRequest

                ' Key drop and key pull times are added only when set, and without the
                ' IsValidSqlDateTime check used for other dates; when empty, the parameter is
                ' omitted so the procedure's default applies.
                If Not IsEmptyDotNetDateTime(Ticket.KeyDropDateTime) Then
                    SQLcmd.Parameters.Add("@KeyDropDateTime", SqlDbType.DateTime).Value = Ticket.KeyDropDateTime
                End If

                If Not IsEmptyDotNetDateTime(Ticket.KeyPullDateTime) Then
                    SQLcmd.Parameters.Add("@KeyPullDateTime", SqlDbType.DateTime).Value = Ticket.KeyPullDateTime
                End If

                SQLcmd.Parameters.Add("@FlightNumber", SqlDbType.NVarChar).Value = Ticket.FlightNumber
                SQLcmd.Parameters.Add("@AirlineCode", SqlDbType.NVarChar).Value = Ticket.AirlineCode
                SQLcmd.Parameters.Add("@AirportCode", SqlDbType.NVarChar).Value = Ticket.AirportCode
                If IsEmptyDotNetDateTime(Ticket.GarageExitDateTime) Then
                    SQLcmd.Parameters.Add("@GarageExitDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    If IsValidSqlDateTime(Ticket.GarageExitDateTime) Then
                        SQLcmd.Parameters.Add("@GarageExitDateTime", SqlDbType.DateTime).Value = Ticket.GarageExitDateTime
                    Else
                        SQLcmd.Parameters.Add("@GarageExitDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    End If
                End If
                If Ticket.GarageExit_EmployeeID <= 0 Then
                    SQLcmd.Parameters.Add("@GarageExit_EmployeeID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@GarageExit_EmployeeID", SqlDbType.Int).Value = Ticket.GarageExit_EmployeeID
                End If
                If Ticket.GarageExitLocationID <= 0 Then
                    SQLcmd.Parameters.Add("@GarageExitLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    SQLcmd.Parameters.Add("@GarageExitLocationID", SqlDbType.Int).Value = Ticket.GarageExitLocationID
                End If
                SQLcmd.Parameters.Add("@WillCallName", SqlDbType.NVarChar).Value = Ticket.WillCallName
                SQLcmd.Parameters.Add("@VehicleMileage", SqlDbType.NVarChar).Value = Ticket.VehicleMileage
                ' Greeter, player card, FPP number and meta token go through CheckSqlInt or
                ' CheckSqlString, like the make and model values above.
                SQLcmd.Parameters.Add("@GreeterEmployeeID", SqlDbType.Int).Value = CheckSqlInt(Ticket.GreeterEmployeeID)
                SQLcmd.Parameters.Add("@PlayerCard", SqlDbType.NVarChar).Value = CheckSqlString(Ticket.TicketPlayerCard)
                SQLcmd.Parameters.Add("@FPP_Number", SqlDbType.NVarChar).Value = CheckSqlString(Ticket.FPP_Number)
                SQLcmd.Parameters.Add("@MetaToken", SqlDbType.NVarChar).Value = CheckSqlString(Ticket.MetaToken)

                ' Priorities below 1, negatives included, are sent as 0 rather than NULL; only
                ' values of 1 or more go through CheckSqlInt.
                If Ticket.RequestPriority < 1 Then
                    SQLcmd.Parameters.Add("@RequestPriority", SqlDbType.Int).Value = 0
                Else
                    SQLcmd.Parameters.Add("@RequestPriority", SqlDbType.Int).Value = CheckSqlInt(Ticket.RequestPriority)
                End If

                ' The PropertyID setting, read as a string with a default of "1", is kept in
                ' _PropertyID. The @PropertyID parameter is added only when that value is greater
                ' than 1, so under the default the procedure receives no property value at all.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then SQLcmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID
                ' With an empty ConnectionString the command is handed on with no connection set.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    SQLcmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' Success rests only on the shape of the result: a DataSet whose first table has
                ' at least one row. Each of the three failing shapes below is logged with its own
                ' message.
                Dim ds As DataSet = GetDataSetFromCommand(SQLcmd)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            bSuccess = True
                            ' Custom data is saved only when at least one of the listed text
                            ' fields is non-empty or the binary field is set; a ParkingCustom with
                            ' all of them empty triggers no call.
                            If Ticket.ParkingCustom IsNot Nothing Then
                                If Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField0) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField1) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField2) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField3) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField4) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField5) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField6) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField7) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField8) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField9) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField10) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CashCardNumber) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.CheckNumber) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.PatronID) Or
                                   Ticket.ParkingCustom.CustomBinaryField0 IsNot Nothing Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.PickupAssignmentDateTime) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.PickupCreateDateTime) Or
                                   Not String.IsNullOrEmpty(Ticket.ParkingCustom.PickupDateTime) Then
                                    Dim pCustomDAL As New CustomHandler.ParkingCustomDAL
                                    Try
                                        ' Copied in before the save so the custom record carries
                                        ' the same ParkingTransID that was sent to
                                        ' val.UpdateTicket.
                                        Ticket.ParkingCustom.ParkingTransID = Ticket.ParkingTransID
                                        ' A False return or an exception from this save is only
                                        ' logged; the method still returns True because the ticket
                                        ' update itself already succeeded.
                                        If Not pCustomDAL.AddUpdateOrDeleteParkingCustom(Ticket.ParkingCustom, 1, Nothing, ConnectionString) Then
                                            _log.Error(String.Format("AddUpdateOrDeleteParkingCustom {0} - {1}",
                                                                       MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                                                       MethodBase.GetCurrentMethod().Name), String.Empty)
                                        End If

                                    Catch ex As Exception
                                        _log.Error(String.Format("AddUpdateOrDeleteParkingCustom {0} - {1}",
                                                                   MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                                                   MethodBase.GetCurrentMethod().Name), ex)
                                    Finally
                                        pCustomDAL = Nothing
                                    End Try
                                End If
                            End If

                            ' Damages are saved only for a non-empty list, keyed by TicketNumber
                            ' and with Actions.Add; as with the custom save, a failure here is
                            ' logged and leaves the True result unchanged.
                            If Ticket.Damages IsNot Nothing Then
                                If Ticket.Damages.Count > 0 Then
                                    Try
                                        AddOrDeleteTicketDamages(Ticket.TicketNumber, Ticket.Damages, Actions.Add)
                                    Catch ex As Exception
                                        _log.Error(String.Format("AddOrDeleteTicketDamages {0} - {1}",
                                                                   MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                                                   MethodBase.GetCurrentMethod().Name), ex)
                                    End Try

                                End If
                            End If

                        Else
                            ' A result table with no rows counts as a failed update even though
                            ' the procedure ran without raising an error.
                            bSuccess = False
                            _log.Error(String.Format(" {0} - {1} : bSuccess = False,  ds.table(0).rows = 0.",
                                                        MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                                        MethodBase.GetCurrentMethod().Name), String.Empty)
                        End If
                    Else
                        bSuccess = False
                        _log.Error(String.Format(" {0} - {1} :  bSuccess = False, ds.tables.count = 0.",
                                                    MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                                    MethodBase.GetCurrentMethod().Name), String.Empty)
                    End If
                Else
                    ' A Nothing result from GetDataSetFromCommand is also treated as failure.
                    bSuccess = False
                    _log.Error(String.Format(" {0} - {1} :  bSuccess = False, ds is nothing.",
                                                MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                                MethodBase.GetCurrentMethod().Name), String.Empty)
                End If
            Catch ex As Exception
                ' Exceptions from building parameters, running the procedure or reading the result
                ' are logged with the class and method name and turned into False; this handler
                ' does not rethrow them.
                _log.Error(String.Format("{0} - {1}",
                                               MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                               MethodBase.GetCurrentMethod().Name), ex)
                bSuccess = False
            Finally
                ' The check covers the case where the SqlCommand constructor itself threw, leaving
                ' SQLcmd as Nothing.
                If Not SQLcmd Is Nothing Then
                    SQLcmd.Dispose()
                End If
                SQLcmd = Nothing
            End Try
            Return bSuccess
        End Function

#End Region

    End Class

End Namespace
