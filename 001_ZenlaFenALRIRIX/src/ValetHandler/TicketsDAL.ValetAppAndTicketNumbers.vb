' Writes valet tickets coming from the valet app into SQL Server through stored procedures, and
' prepares unsaved tickets for new arrivals, as part of the TicketsDAL data-access class.
' InsertOrUpdateTicketFromValetApp cleans the ticket number and looks up any existing ticket with
' it. From that ticket's guest type and its request, retrieval and delivery times, it decides
' whether to reject, continue the old transaction or start a new one. It then sends every field to
' one procedure and saves services and custom fields against the returned identity.
' LookNextTicketNumber formats the next number for a guest type, and
' InitializeNewTicketByTicketNumber splits a scanned number into prefix and numeric part to fill
' in guest type, rate, area and arrival details, while both database paths reload the shared
' _PropertyID field from configuration before use.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities.ConfigHandler
Imports CommonUtilities.DBHelper

Namespace ValetHandler
Partial Public Class TicketsDAL
    Inherits CommonUtilities.GenericDALv2(Of TicketInformation)

    Public Function InsertOrUpdateTicketFromValetApp(ByRef Ticket As TicketInformation, Username As String, Optional ByVal AddNewDriver As Boolean = False, Optional ByVal IsScrubArrival As Boolean = False, Optional ByVal IsScrubReArrival As Boolean = False, Optional ByVal ReactiveHotelTicket As Boolean = False, Optional ByVal connectionString As String = "") As Integer
        Dim result As Boolean = False
        Dim retval As Long = -1
        Dim cmd As SqlCommand = Nothing
        Dim res As DataSet = Nothing
        Try
            cmd = New SqlCommand("val.InsertOrUpdateTicketFromValetApp")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            Dim errorNumber As Integer
            Dim TicketNumber As String = Ticket.TicketNumber
            ' Removes every non-word character so the lookup and the saved value use the same
            ' form, e.g. "AB-12 34" becomes "AB1234". Ticket.TicketNumber itself is left
            ' unchanged; only this cleaned copy is used from here on.
            TicketNumber = System.Text.RegularExpressions.Regex.Replace(TicketNumber, "\W", "")
            Dim oldTicket As TicketInformation
            ' The existing ticket under the cleaned number drives every decision below; Nothing
            ' means the number is unused and all checks are skipped.
            oldTicket = RetrieveTicketByTicketNumber(TicketNumber, "", Nothing)

            Dim keepExistingTicketCondisered As Boolean = False
            If oldTicket IsNot Nothing Then
                ' For hotel tickets a delivered ticket is not rejected. Its stored details are
                ' reused for a new transaction, or, with ReactiveHotelTicket, the old transaction
                ' id is sent instead.
                If oldTicket.SystemGuestTypeID = SystemGuestType.Hotel Then
                    If oldTicket.HotelIsCheckedOut And ReactiveHotelTicket = False Then
                        Return -3
                    End If
                    ' A valid request time with no valid retrieval time means the car has been
                    ' asked for but not brought back yet, so the arrival is refused with -4.
                    If IsValidSqlDateTime(oldTicket.RequestDateTime) And IsValidSqlDateTime(oldTicket.RetrievalDateTime) = False Then
                        Return -4
                    End If
                    ' Requested and delivered without reactivation makes the old ticket the
                    ' template for a new transaction. With reactivation, or when the ticket was
                    ' never requested, the old transaction id goes to the procedure instead.
                    If IsValidSqlDateTime(oldTicket.RequestDateTime) And IsValidSqlDateTime(oldTicket.DeliveryDateTime) Then
                        If ReactiveHotelTicket = False Then
                            keepExistingTicketCondisered = True
                        Else
                            If oldTicket.ParkingTransID > 0 Then
                                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = oldTicket.ParkingTransID
                            End If
                        End If
                    Else
                        If oldTicket.ParkingTransID > 0 Then
                            cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = oldTicket.ParkingTransID
                        End If
                    End If

                    ' Space, area, location and employee fields always take the incoming values.
                    ' Driver, VIN, plate (with its state), names, phone, posting name and player
                    ' card change only when the incoming value is positive or non-empty. The three
                    ' note fields are always overwritten, even with empty text, and everything
                    ' else, such as guest type, make, model and color, stays as stored.
                    If keepExistingTicketCondisered Then
                        oldTicket.ParkedSpace = Ticket.ParkedSpace
                        oldTicket.ArrivalByEmployeeID = Ticket.ArrivalByEmployeeID
                        oldTicket.ArrivalLocationID = Ticket.ArrivalLocationID
                        oldTicket.ParkedByEmployeeID = Ticket.ParkedByEmployeeID
                        oldTicket.AreaID = Ticket.AreaID
                        If Ticket.DriverID > 0 Then oldTicket.DriverID = Ticket.DriverID
                        If Not String.IsNullOrEmpty(Ticket.VIN) Then oldTicket.VIN = Ticket.VIN
                        If Not String.IsNullOrEmpty(Ticket.License) Then
                            oldTicket.License = Ticket.License
                            oldTicket.LicenseStateAbbrev = Ticket.LicenseStateAbbrev
                        End If
                        If Not String.IsNullOrEmpty(Ticket.GuestFirstName) Then oldTicket.GuestFirstName = Ticket.GuestFirstName
                        If Not String.IsNullOrEmpty(Ticket.GuestLastName) Then oldTicket.GuestLastName = Ticket.GuestLastName
                        If Not String.IsNullOrEmpty(Ticket.Phone) Then oldTicket.Phone = Ticket.Phone
                        If Not String.IsNullOrEmpty(Ticket.PostingGuestName) Then oldTicket.PostingGuestName = Ticket.PostingGuestName
                        If Not String.IsNullOrEmpty(Ticket.PlayerCard) Then oldTicket.PlayerCard = Ticket.PlayerCard
                        oldTicket.Notes = Ticket.Notes
                        oldTicket.VehicleNote = Ticket.VehicleNote
                        oldTicket.DriverNote = Ticket.DriverNote

                        ' Replacing the ByRef ticket means the caller sees the merged record and
                        ' every parameter below is read from it.
                        Ticket = oldTicket
                        Ticket.ParkingTransID = 0 'Force making it an insert
                    End If

                ElseIf oldTicket.SystemGuestTypeID = SystemGuestType.HotelAlternateTransportation Then
                    ' Alternate-transportation tickets have no checked-out rejection. Only the
                    ' requested-but-not-retrieved case returns -4.
                    If IsValidSqlDateTime(oldTicket.RequestDateTime) And IsValidSqlDateTime(oldTicket.RetrievalDateTime) = False Then
                        Return -4
                    End If

                    ' Reuse as a new transaction needs request, retrieval and delivery all valid
                    ' and the stay not checked out; any other state sends the old transaction id.
                    If IsValidSqlDateTime(oldTicket.RequestDateTime) And IsValidSqlDateTime(oldTicket.RetrievalDateTime) And IsValidSqlDateTime(oldTicket.DeliveryDateTime) And oldTicket.HotelIsCheckedOut = False Then
                        keepExistingTicketCondisered = True
                    Else
                        If oldTicket.ParkingTransID > 0 Then
                            cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = oldTicket.ParkingTransID
                        End If
                    End If

                    If keepExistingTicketCondisered Then
                        oldTicket.ParkedSpace = Ticket.ParkedSpace
                        oldTicket.ArrivalByEmployeeID = Ticket.ArrivalByEmployeeID
                        oldTicket.ArrivalLocationID = Ticket.ArrivalLocationID
                        oldTicket.ParkedByEmployeeID = Ticket.ParkedByEmployeeID
                        oldTicket.AreaID = Ticket.AreaID
                        If Ticket.DriverID > 0 Then oldTicket.DriverID = Ticket.DriverID
                        If Not String.IsNullOrEmpty(Ticket.VIN) Then oldTicket.VIN = Ticket.VIN
                        If Not String.IsNullOrEmpty(Ticket.License) Then
                            oldTicket.License = Ticket.License
                            oldTicket.LicenseStateAbbrev = Ticket.LicenseStateAbbrev
                        End If
                        If Not String.IsNullOrEmpty(Ticket.GuestFirstName) Then oldTicket.GuestFirstName = Ticket.GuestFirstName
                        If Not String.IsNullOrEmpty(Ticket.GuestLastName) Then oldTicket.GuestLastName = Ticket.GuestLastName
                        If Not String.IsNullOrEmpty(Ticket.Phone) Then oldTicket.Phone = Ticket.Phone
                        If Not String.IsNullOrEmpty(Ticket.PostingGuestName) Then oldTicket.PostingGuestName = Ticket.PostingGuestName
                        If Not String.IsNullOrEmpty(Ticket.PlayerCard) Then oldTicket.PlayerCard = Ticket.PlayerCard
                        oldTicket.Notes = Ticket.Notes
                        oldTicket.VehicleNote = Ticket.VehicleNote
                        oldTicket.DriverNote = Ticket.DriverNote

                        Ticket = oldTicket
                        Ticket.ParkingTransID = 0 'Force making it an insert
                    End If
                Else
                    ' For all other guest types a request without retrieval gives -4 and any valid
                    ' delivery time gives -2, so a finished ticket number cannot be arrived again;
                    ' otherwise the existing transaction id is sent.
                    If IsValidSqlDateTime(oldTicket.RequestDateTime) And IsValidSqlDateTime(oldTicket.RetrievalDateTime) = False Then
                        Return -4
                    End If
                    If IsValidSqlDateTime(oldTicket.DeliveryDateTime) Then
                        Return -2
                    End If
                    If oldTicket.ParkingTransID > 0 Then
                        cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = oldTicket.ParkingTransID
                    End If
                End If
            Else
                If Ticket.ParkingTransID = 0 And Ticket.ParkedSpace <> "" Then
                End If
            End If

            ' Services default to an empty list so the service update after a successful save
            ' always receives a list.
            If Ticket.Services Is Nothing Then Ticket.Services = New List(Of TicketServiceInformation)
            ' From here oldTicket is dereferenced for fallback values, so an unused number gets an
            ' empty TicketInformation whose fields supply those fallbacks.
            If oldTicket Is Nothing Then oldTicket = New TicketInformation
            ' The cleaned number is sent with a declared size of 13 characters.
            cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar, 13).Value = TicketNumber
            cmd.Parameters.Add("@ArrivalBy_EmployeeID", SqlDbType.Int).Value = Ticket.ArrivalByEmployeeID
            cmd.Parameters.Add("@ArrivalLocationID", SqlDbType.Int).Value = Ticket.ArrivalLocationID
            cmd.Parameters.Add("@SpaceNumber", SqlDbType.NVarChar).Value = Ticket.ParkedSpace
            cmd.Parameters.Add("@ParkedAreaID", SqlDbType.BigInt).Value = Ticket.AreaID
            cmd.Parameters.Add("@VIN", SqlDbType.NVarChar).Value = Ticket.VIN
            cmd.Parameters.Add("@Plate", SqlDbType.NVarChar).Value = Ticket.License
            cmd.Parameters.Add("@PlateState", SqlDbType.NVarChar).Value = Ticket.LicenseStateAbbrev
            cmd.Parameters.Add("@GuestFirstName", SqlDbType.NVarChar).Value = Ticket.GuestFirstName
            cmd.Parameters.Add("@GuestLastName", SqlDbType.NVarChar).Value = Ticket.GuestLastName
            cmd.Parameters.Add("@GuestPhoneNumber", SqlDbType.NVarChar).Value = Ticket.Phone
            cmd.Parameters.Add("@PostingGuestName", SqlDbType.NVarChar).Value = Ticket.PostingGuestName
            cmd.Parameters.Add("@PlayerCard", SqlDbType.NVarChar).Value = Ticket.PlayerCard
            cmd.Parameters.Add("@Notes", SqlDbType.NVarChar).Value = Ticket.Notes
            cmd.Parameters.Add("@VehicleNotes", SqlDbType.NVarChar).Value = Ticket.VehicleNote
            cmd.Parameters.Add("@DriverNotes", SqlDbType.NVarChar).Value = Ticket.DriverNote
            cmd.Parameters.Add("@AddNewDriver", SqlDbType.Bit).Value = AddNewDriver
            cmd.Parameters.Add("@IsScrubArrival", SqlDbType.Bit).Value = IsScrubArrival
            cmd.Parameters.Add("@IsScrubRearrival", SqlDbType.Bit).Value = IsScrubReArrival
            cmd.Parameters.Add("@IsRental", SqlDbType.Bit).Value = Ticket.IsRental

            ' Lookup IDs fall back to the old ticket's value when the incoming one is not
            ' positive, and the parameter is left out when neither is. For example, MakeID 0 with
            ' an old MakeID of 7 sends 7, and both 0 sends no @MakeID.
            If Ticket.MakeID > 0 Then cmd.Parameters.Add("@MakeID", SqlDbType.Int).Value = Ticket.MakeID Else If oldTicket.MakeID > 0 Then cmd.Parameters.Add("@MakeID", SqlDbType.Int).Value = oldTicket.MakeID
            If Ticket.ModelID > 0 Then cmd.Parameters.Add("@ModelID", SqlDbType.Int).Value = Ticket.ModelID Else If oldTicket.ModelID > 0 Then cmd.Parameters.Add("@ModelID", SqlDbType.Int).Value = oldTicket.ModelID
            If Ticket.ColorID > 0 Then cmd.Parameters.Add("@ColorID", SqlDbType.Int).Value = Ticket.ColorID Else If oldTicket.ColorID > 0 Then cmd.Parameters.Add("@ColorID", SqlDbType.Int).Value = oldTicket.ColorID
            If Ticket.ReservationID > 0 Then cmd.Parameters.Add("@ReservationID", SqlDbType.BigInt).Value = Ticket.ReservationID Else If oldTicket.ReservationID > 0 Then cmd.Parameters.Add("@ReservationID", SqlDbType.BigInt).Value = oldTicket.ReservationID
            ' Free-text descriptions fall back the same way but are always sent, even when the old
            ' ticket's value is empty too.
            If Ticket.NewMakeDesc <> "" Then cmd.Parameters.Add("@NewMakeDesc", SqlDbType.NVarChar).Value = Ticket.NewMakeDesc Else cmd.Parameters.Add("@NewMakeDesc", SqlDbType.NVarChar).Value = oldTicket.NewMakeDesc
            If Ticket.NewModelDesc <> "" Then cmd.Parameters.Add("@NewModelDesc", SqlDbType.NVarChar).Value = Ticket.NewModelDesc Else cmd.Parameters.Add("@NewModelDesc", SqlDbType.NVarChar).Value = oldTicket.NewModelDesc
            If Ticket.NewColorDesc <> "" Then cmd.Parameters.Add("@NewColorDesc", SqlDbType.NVarChar).Value = Ticket.NewColorDesc Else cmd.Parameters.Add("@NewColorDesc", SqlDbType.NVarChar).Value = oldTicket.NewColorDesc
            ' @Username is sent only when a name is supplied.
            If Username <> "" Then cmd.Parameters.Add("@Username", SqlDbType.NVarChar).Value = Username
            ' An empty reservation number, a zero guest type or driver, and a non-positive rate or
            ' parked-by employee are sent as SQL NULL rather than as 0 or empty text.
            If Ticket.ReservationNumber = "" Then cmd.Parameters.Add("@ReservationNumber", SqlDbType.NVarChar).Value = DBNull.Value Else cmd.Parameters.Add("@ReservationNumber", SqlDbType.NVarChar).Value = Ticket.ReservationNumber
            If Ticket.GuestTypeID <> 0 Then cmd.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = Ticket.GuestTypeID Else cmd.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = DBNull.Value
            If Ticket.DriverID <> 0 Then cmd.Parameters.Add("@DriverID", SqlDbType.Int).Value = Ticket.DriverID Else cmd.Parameters.Add("@DriverID", SqlDbType.Int).Value = DBNull.Value
            If Ticket.RateID <= 0 Then cmd.Parameters.Add("@RateID", SqlDbType.Int).Value = DBNull.Value Else cmd.Parameters.Add("@RateID", SqlDbType.Int).Value = Ticket.RateID
            If Ticket.ParkedByEmployeeID <= 0 Then cmd.Parameters.Add("@ParkedByEmployeeID", SqlDbType.Int).Value = DBNull.Value Else cmd.Parameters.Add("@ParkedByEmployeeID", SqlDbType.Int).Value = Ticket.ParkedByEmployeeID

            ' @VIP is 1 only with a non-empty VIPNumber, which is then sent too. Nothing and an
            ' empty string both send 0 and no number.
            If Ticket.VIPNumber IsNot Nothing Then
                If Not Ticket.VIPNumber.Equals(String.Empty) Then
                    cmd.Parameters.Add("@VIP", SqlDbType.Bit).Value = 1
                    cmd.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = Ticket.VIPNumber
                Else
                    cmd.Parameters.Add("@VIP", SqlDbType.Bit).Value = 0
                End If
            Else
                cmd.Parameters.Add("@VIP", SqlDbType.Bit).Value = 0
            End If

            cmd.Parameters.Add("@ReturnDateTime", SqlDbType.DateTime).Value = CheckSqlDateTime(Ticket.ReturnDateTime)
            ' Frequent-flyer and room details keep the old ticket's values when the app leaves
            ' them empty.
            If Ticket.FrequentFlyer <> "" Then cmd.Parameters.Add("@FrequentFlyer", SqlDbType.NVarChar).Value = Ticket.FrequentFlyer Else cmd.Parameters.Add("@FrequentFlyer", SqlDbType.NVarChar).Value = oldTicket.FrequentFlyer
            If Ticket.FrequentFlyerAirline <> "" Then cmd.Parameters.Add("@FrequentFlyerAirline", SqlDbType.NVarChar).Value = Ticket.FrequentFlyerAirline Else cmd.Parameters.Add("@FrequentFlyerAirline", SqlDbType.NVarChar).Value = oldTicket.FrequentFlyerAirline
            If Ticket.HotelRoomNumber <> "" Then cmd.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = Ticket.HotelRoomNumber Else cmd.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = oldTicket.HotelRoomNumber
            cmd.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = CheckSqlDateTime(Ticket.CheckInDateTime)
            ' The original ticket number is forwarded only from an existing ticket that has one.
            If Not String.IsNullOrEmpty(oldTicket.OriginalTicketNumber) Then
                cmd.Parameters.Add("@OriginalTicketNumber", SqlDbType.NVarChar, 13).Value = oldTicket.OriginalTicketNumber
            End If
            ' The procedure fills this output parameter, which is read after execution as the
            ' transaction identity.
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            ' Hotel-only fields. SystemGuestTypeID here is the old ticket's after a merge,
            ' otherwise whatever the caller set.
            If Ticket.SystemGuestTypeID = SystemGuestType.Hotel Then
                cmd.Parameters.Add("@HotelIsCheckedOut", SqlDbType.Bit).Value = Ticket.HotelIsCheckedOut
                If Ticket.HotelRegistrationNumber <> "" Then cmd.Parameters.Add("@HotelRegistrationNumber", SqlDbType.NVarChar).Value = Ticket.HotelRegistrationNumber Else cmd.Parameters.Add("@HotelRegistrationNumber", SqlDbType.NVarChar).Value = oldTicket.HotelRegistrationNumber
            End If

            If Ticket.PartyID <= 0 Then cmd.Parameters.Add("@PartyID", SqlDbType.Int).Value = DBNull.Value Else cmd.Parameters.Add("@PartyID", SqlDbType.Int).Value = Ticket.PartyID

            cmd.Parameters.Add("@Email", SqlDbType.NVarChar).Value = Ticket.Email
            ' PropertyID is read from configuration with default "1", and only values above 1 are
            ' sent, so property 1 calls the procedure without @PropertyID.
            _PropertyID = CInt(GetConfigValue(Of String)("PropertyID", "1"))
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            ' An empty connection string lets GetDataSetFromCommand use its default connection.
            If String.IsNullOrEmpty(connectionString) Then
                res = GetDataSetFromCommand(cmd)
            Else
                res = GetDataSetFromCommand(cmd, connectionString)
            End If


            ' Table 0, row 0 is expected to hold ResultError, where 0 means success, and on
            ' failure table 1 carries the SQL error details. Each missing level is logged and
            ' yields -1.
            If Not (res Is Nothing) Then
                If res.Tables.Count > 0 Then
                    If res.Tables(0).Rows.Count > 0 Then
                        errorNumber = CInt(res.Tables(0).Rows(0).Item("ResultError"))
                        If errorNumber = 0 Then

                            ' @Identity overwrites ParkingTransID only when the ticket had none (a
                            ' new or merged-as-new ticket), so an update keeps its own id.
                            retval = CLng(cmd.Parameters("@Identity").Value)
                            If Ticket.ParkingTransID < 1 Then Ticket.ParkingTransID = retval
                            ' Services and custom fields are saved only for a positive identity.
                            ' Their failures are only logged, so the identity is still returned
                            ' even if they fail.
                            If retval > 0 Then
                                Dim sw As New RatesHandler.ServicesDAL
                                Try
                                    sw.UpdateTicketServices(retval, Ticket.Services, "")
                                Catch ex As Exception
                                    _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. Saving Services ", "InsertOrUpdateTicketFromValetApp"), ex)
                                Finally
                                    sw = Nothing
                                End Try

                                If Ticket.ParkingCustom IsNot Nothing Then
                                    ' Custom fields are written only when at least one text field
                                    ' or the binary field holds data. The record is linked to the
                                    ' transaction first and is saved with the Insert action.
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
                                       Ticket.ParkingCustom.CustomBinaryField0 IsNot Nothing Then
                                        Dim cph As New CustomHandler.ParkingCustomDAL
                                        Try
                                            Ticket.ParkingCustom.ParkingTransID = Ticket.ParkingTransID
                                            If Not cph.AddUpdateOrDeleteParkingCustom(Ticket.ParkingCustom, SharedEnums.ModelAction.Insert, Nothing, connectionString) Then
                                                _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. Saving Custom Fields ", "AddUpdateOrDeleteParkingCustom"))
                                            End If
                                        Catch ex As Exception
                                            _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. Saving Custom Fields ", "InsertOrUpdateTicketFromValetApp"), ex)

                                        Finally
                                            cph = Nothing
                                        End Try
                                    End If
                                End If

                            End If

                        Else
                            ' When the procedure reports an error, its details are logged from the
                            ' error table if that table has a row.
                            retval = -1
                            If res.Tables.Count > 1 Then
                                If res.Tables(1).Rows.Count > 0 Then
                                    _log.Error("An error ocurred on method InsertOrUpdateTicketFromValetApp, InsertOrUpdateTicketFromValetApp. ErrorNumer:{0}, Severity:{1}, State:{2}, Procedure:{3}, Line:{4}, Message:{5} ", _
                                               CStr(res.Tables(1).Rows(0).Item("ERROR_NUMBER")), CStr(res.Tables(1).Rows(0).Item("ERROR_SEVERITY")), CStr(res.Tables(1).Rows(0).Item("ERROR_STATE")), _
                                               CStr(res.Tables(1).Rows(0).Item("ERROR_PROCEDURE")), CStr(res.Tables(1).Rows(0).Item("ERROR_LINE")), CStr(res.Tables(1).Rows(0).Item("ERROR_MESSAGE")))
                                End If
                            Else
                                _log.Error("An error ocurred on method InsertOrUpdateTicketFromValetApp, TicketDAL. DS.Tables.Count < 2 (Error Table), expecting > 0 ")
                            End If
                        End If
                    Else
                        retval = -1
                        _log.Error("An error ocurred on method InsertOrUpdateTicketFromValetApp, TicketDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                    End If
                Else
                    retval = -1
                    _log.Error("An error ocurred on method InsertOrUpdateTicketFromValetApp, TicketDAL. DS.Tables = 0, expecting > 0 ")
                End If
            Else
                retval = -1
                _log.Error("An error ocurred on method InsertOrUpdateTicketFromValetApp, TicketDAL. DS variable is nothing")
            End If
        Catch ex As Exception
            _log.Error("An error ocurred on method InsertOrUpdateTicketFromValetApp, ValetHandler.", ex)
            result = False
        Finally
            ' The early return codes also pass through here, so the data set and command are
            ' disposed on every path.
            If Not res Is Nothing Then
                res.Dispose()
            End If
            res = Nothing
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Builds the next ticket number for a guest type as its TicketPrefix followed by TicketNext,
    ''' e.g. prefix "H" and next 501 give "H501". Errors are logged and rethrown, so the caller
    ''' never receives an empty string from a failure.
    ''' </summary>
    Public Function LookNextTicketNumber(GuestTypeID As Integer) As String
        Dim result As String = String.Empty
        Dim gt As GuestType

        Try
            Dim cmd As New SqlCommand("prk.RetrieveGuestType")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlParameter("@GuestTypeID", SqlDbType.Int)).Value = GuestTypeID
            gt = GetItemFromCommand(Of GuestType)(cmd)
            result = String.Format("{0}{1}", gt.TicketPrefix, gt.TicketNext)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "LookNextTicketNumber"), ex)
            result = String.Empty
            Throw
        Finally
            gt = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds an unsaved ticket for a scanned number. It takes guest type and default rate from the
    ''' number's range, the rate's request priority, the area description, server time and the
    ''' arrival location. Any failure is logged and rethrown.
    ''' </summary>
    Public Function InitializeNewTicketByTicketNumber(TicketNumber As String, AreaID As Integer, StateAbbrev As String, LocationID As Integer, Optional ConnectionString As String = "") As TicketInformation
        Dim result As TicketInformation
        Dim i As Integer
        Dim afterNumbers As Integer

        Try
            result = New TicketInformation
            result.Clear()

            result.TicketNumber = TicketNumber
            result.OriginalTicketNumber = TicketNumber

            Dim Prefix As String
            Dim Value As String

            Dim PrefixValue As Integer
            ' Finds the first digit: everything before it is the prefix and the rest is the
            ' numeric value, e.g. "VL00123" gives afterNumbers 2, prefix "VL" and value 123.
            For i = 0 To TicketNumber.Length - 1
                If Char.IsDigit(TicketNumber.Chars(i)) Then
                    afterNumbers = i
                    Exit For
                End If
            Next
            ' A number that starts with a digit keeps afterNumbers at 0, so the prefix is empty
            ' and the whole text is parsed. A number with no digits also leaves 0, and CInt then
            ' throws.
            If Not afterNumbers > 0 Then
                Prefix = ""
            Else
                Prefix = Left(TicketNumber, afterNumbers)
            End If
            Value = Right(TicketNumber, TicketNumber.Length - afterNumbers)
            ' CInt needs the rest of the text to be numeric; trailing letters, as in "V12A", make
            ' it throw, and that ends in the rethrow below.
            PrefixValue = CInt(Value)

            Dim gth As New ParkingHandler.GuestTypesDAL
            Dim gt As BRAMEVEX_Objects.GuestType
            ' The guest type is matched by numeric value and prefix. When none matches, guest type
            ' and rate stay as Clear left them, and the rate lookup runs only if RateID is
            ' positive.
            gt = gth.RetrieveGuestTypeByTicketRange(PrefixValue, Prefix, ConnectionString)
            If gt IsNot Nothing Then
                result.GuestTypeID = gt.GuestTypeID
                result.GuestTypeDesc = gt.GuestTypeDesc
                result.SystemGuestTypeID = gt.SystemGuestTypeID
                result.SystemGuestTypeDesc = gt.SystemGuestTypeDesc
                result.RateID = gt.DefaultRateID
                result.RateDesc = gt.DefaultRateDesc
            End If
            gt = Nothing
            gth = Nothing

            If result.RateID > 0 Then
                Dim rtd As New RatesHandler.RatesDAL
                Dim rt As BRAMEVEX_Objects.Rate

                ' Only the first rate returned is used, and only for its request priority.
                rt = rtd.RetrieveRates(result.RateID, ConnectionString, "NORMAL", Nothing)(0)
                If rt IsNot Nothing Then
                    result.RequestPriority = rt.RequestPriority
                End If
            End If

            Dim area As BRAMEVEX_Objects.Area
            Dim ah As New ParkingHandler.AreasDAL
            ' Likewise, the first area returned supplies the description, and AreaID is set only
            ' when that area exists.
            area = ah.RetrieveAreas(AreaID, ConnectionString)(0)
            If area IsNot Nothing Then
                result.AreaID = AreaID
                result.AreaDesc = area.AreaDesc
            End If
            area = Nothing
            ah = Nothing

            result.LicenseStateAbbrev = StateAbbrev

            Dim sdt As Date
            Dim AppH As New SystemHandler.ApplicationsDAL
            ' ArrivalDateTime takes the database server's time. If that call throws, local time is
            ' used and initialization continues.
            Try
                sdt = AppH.GetServerDateTime(Nothing, ConnectionString)
            Catch ex As Exception
                sdt = Now
            Finally
                AppH = Nothing
            End Try
            result.ArrivalDateTime = sdt

            result.ArrivalLocationID = LocationID

            ' Only whether the arrival_defaultReturnTime setting exists is checked: when it is
            ' found, the ticket is flagged IsNewTicket.
            Dim cmd As New SqlCommand("syst.GetConfigByKey")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ConfigKey", SqlDbType.NVarChar, 50).Value = "arrival_defaultReturnTime"
            _PropertyID = CInt(GetConfigValue(Of String)("PropertyID", "1"))
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            ' With an explicit connection string the command gets its own connection; otherwise
            ' GetItemFromCommand's default is used.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                cmd.Connection = New SqlConnection(ConnectionString)
            End If
            Dim v As BRAMEVEX_Objects.ConfigSystemItem
            v = GetItemFromCommand(Of ConfigSystemItem)(cmd)

            If v IsNot Nothing Then
                result.IsNewTicket = True
            End If
            v = Nothing
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "InitializeNewTicketByTicketNumber"), ex)
            result = Nothing
            Throw
        End Try

        Return result
    End Function

End Class
End Namespace
