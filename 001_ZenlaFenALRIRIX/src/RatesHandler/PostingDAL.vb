' Stores and reads hotel postings and hotel registrations through stored procedures in the htl
' schema. Each method builds a SqlCommand, fills its parameters from a Posting, a
' HotelRegistration or plain arguments, and passes it to the inherited helpers
' GetDataSetFromCommand, GetListFromCommand or GetValueFromCommand for execution. The
' add/update/delete methods and UpdateRoomKeyGarageStatus share one result contract. The procedure
' returns a first row with an ErrorNumber column and fills the @RowCount output parameter. Success
' needs ErrorNumber 0 and RowCount above 0, and on Add the @Identity output is written back into
' the caller's object. Every method that sends @PropertyID re-reads the PropertyID setting into
' the shared _PropertyID field and adds the parameter only when the value is above 1.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace RatesHandler
    ''' <summary>
    ''' Typed on Posting through GenericDALv2. The registration reads call GetListFromCommand(Of
    ''' HotelRegistration) explicitly so the helper builds HotelRegistration objects instead.
    ''' </summary>
    Public Class PostingDAL
        Inherits GenericDALv2(Of Posting)

#Region "Private instance variables"
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Returns True only when the procedure reports ErrorNumber 0 and a RowCount above 0. On a
        ''' successful Add, Posting.PostingID is overwritten with the new identity. ErrorID is
        ''' written only when ErrorNumber is 100, so otherwise it keeps whatever the caller passed
        ''' in. Exceptions are logged and rethrown, so a False result always comes from the
        ''' database's answer, never from a failure. conn_string goes to GetDataSetFromCommand
        ''' together with the command.
        ''' </summary>
        Public Function AddUpdateOrDeletePosting(ByVal Posting As Posting, ByVal Action As Enums.Actions, ByRef ErrorID As Integer, Optional ByVal Connection As SqlClient.SqlConnection = Nothing, Optional ByVal transaction As SqlClient.SqlTransaction = Nothing, Optional ByVal conn_string As String = "") As Boolean
            Dim bResult As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try
                ' Without a transaction, the command is bound to a connection only when one was
                ' supplied. With a transaction, the three-argument constructor binds the
                ' connection and transaction together, and SqlClient requires that transaction to
                ' belong to that connection.
                If transaction Is Nothing Then
                    cmd = New SqlClient.SqlCommand("htl.AddUpdateOrDeletePosting")

                    If Connection IsNot Nothing Then
                        cmd.Connection = Connection
                    End If
                Else
                    cmd = New SqlClient.SqlCommand("htl.AddUpdateOrDeletePosting", Connection, transaction)
                End If

                ' The key is sent for every action. Delete needs nothing else, so all the column
                ' parameters below are added only for Add and Update.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@PostingID", SqlDbType.BigInt)).Value = Posting.PostingID
                If Action <> CommonUtilities.Enums.Actions.Delete Then
                    ' Sized string parameters cap their input: SqlClient cuts longer values down
                    ' to the declared size, for example 13 characters here. Only the ticket
                    ' numbers and the posted time pass through the DBHelper checks; the other
                    ' fields are sent as they are.
                    cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar, 13).Value = CommonUtilities.DBHelper.CheckSqlString(Posting.TicketNumber)
                    cmd.Parameters.Add("@Posted", SqlDbType.Int).Value = Posting.Posted
                    cmd.Parameters.Add("@PostedDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Posting.PostedDateTime)
                    cmd.Parameters.Add("@RegistrationNumber", SqlDbType.NVarChar, 50).Value = Posting.RegistrationNumber
                    cmd.Parameters.Add("@PostedMethod", SqlDbType.Char).Value = Posting.PostedMethod
                    cmd.Parameters.Add("@FailedPostReason", SqlDbType.NVarChar, 200).Value = Posting.FailedPostReason
                    cmd.Parameters.Add("@GuestName", SqlDbType.NVarChar, 50).Value = Posting.GuestName
                    cmd.Parameters.Add("@PostedBy", SqlDbType.NVarChar, 20).Value = Posting.PostedBy
                    cmd.Parameters.Add("@PostingAmount", SqlDbType.Money).Value = Posting.PostingAmount
                    cmd.Parameters.Add("@RoomNumber", SqlDbType.NVarChar, 20).Value = Posting.RoomNumber
                    cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = Posting.ParkingTransID
                    cmd.Parameters.Add("@OriginalTicketNumber", SqlDbType.NVarChar, 13).Value = CommonUtilities.DBHelper.CheckSqlString(Posting.OriginalTicketNumber)
                    cmd.Parameters.Add("@PostedEmployeeID", SqlDbType.Int).Value = Posting.PostedEmployeeID
                    cmd.Parameters.Add("@LocationID", SqlDbType.Int).Value = Posting.LocationID
                    cmd.Parameters.Add("@TipAmount", SqlDbType.Money).Value = Posting.TipAmount
                    cmd.Parameters.Add("@ReferenceNumber", SqlDbType.NVarChar, 50).Value = Posting.ReferenceNumber
                    cmd.Parameters.Add("@RateID", SqlDbType.NVarChar).Value = Posting.RateID
                End If
                ' The enum is sent as its integer value; Delete is the only value that also leaves
                ' out the column parameters above.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' These output parameters are filled by the procedure and read after execution:
                ' @RowCount decides success and @Identity supplies the new key on Add.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' The audit user name is the same PostedBy value already sent as @PostedBy.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = Posting.PostedBy
                cmd.CommandType = CommandType.StoredProcedure

                ' Row 0 of the first table carries ErrorNumber, plus severity, state, procedure,
                ' line and message columns when an error occurred.
                ds = GetDataSetFromCommand(cmd, conn_string)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The column value is converted implicitly to Integer; a value that
                            ' can't be converted raises an exception that the Catch below logs and
                            ' rethrows.
                            ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                ' Both output parameters were added above, so this test always
                                ' passes and success rests on the RowCount value. For example, an
                                ' Update whose PostingID matches no row gives ErrorNumber 0 and
                                ' RowCount 0, and the method returns False with a warning.
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        bResult = True
                                        ' Only Add writes the identity back. The resulting
                                        ' PostingID is the kind of key UpdatePostingTaxes takes.
                                        If Action = Enums.Actions.Add Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - Posting added.")
                                                Posting.PostingID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        bResult = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                bResult = False
                                _log.Info("Posting add/update falied")
                                ' ErrorNumber 100 is handed to the caller through ErrorID without
                                ' an error-level log. Any other nonzero number is logged with the
                                ' full error detail from the row.
                                If ErrorNumber = 100 Then
                                    ErrorID = ErrorNumber
                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, DriverDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeletePosting",
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                                    End If
                                End If
                            End If
                        Else
                            ' The three Else branches below cover a missing row, a missing table
                            ' and a missing DataSet. Each returns False with its own log line, so
                            ' the log shows which level of the result was absent.
                            bResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeletePosting"))
                        End If
                    Else
                        bResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeletePosting"))
                    End If
                Else
                    bResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS variable is nothing", "AddUpdateOrDeletePosting"))
                End If
            Catch ex As Exception
                ' Throw keeps the original stack trace. Because of the rethrow, setting bResult
                ' here has no effect on what the caller sees.
                _log.Error(String.Format("An error ocurred on method {0}, PostingDAL.", "AddUpdateOrDeletePosting"), ex)
                bResult = False
                Throw
            Finally
                ' Finally disposes the command and DataSet on every path, including the rethrow.
                ' The connection and transaction passed in are not disposed here.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return bResult
        End Function

        Public Function RetrievePostingsByTicketNumber(ByVal TicketNumber As String, Optional ByVal conn_string As String = "", Optional ByVal conn As SqlClient.SqlConnection = Nothing) As List(Of Posting)
            Dim retList As List(Of Posting)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("htl.RetrievePostings")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2
                ' When no connection is supplied, a new SqlConnection is built from conn_string
                ' and attached to the command. GetListFromCommand is then called with the command
                ' alone.
                If conn Is Nothing Then
                    conn = New SqlClient.SqlConnection(conn_string)
                End If

                cmd.Connection = conn

                'PropertyID added
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                ' The config value, "1" by default, is compared numerically with 1. A setting of
                ' "1" or lower leaves @PropertyID out; "3" adds @PropertyID = 3. A non-numeric
                ' setting raises an exception here, which the Catch turns into a Nothing result.
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ' The untyped overload is used, so the rows come back as Posting objects through
                ' the class's type argument.
                retList = GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePostingsByTicketNumber"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return retList
        End Function

        ''' <summary>
        ''' Same query as RetrievePostingsByTicketNumber, but it never builds a connection. With
        ''' conn Nothing the command has no connection, and GetListFromCommand gets no connection
        ''' string either.
        ''' </summary>
        Public Function RetrievePostingsByTicketNumberUsingConn(ByVal TicketNumber As String, Optional ByVal conn As SqlClient.SqlConnection = Nothing) As List(Of Posting)
            Dim retList As List(Of Posting)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("htl.RetrievePostings")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2

                ' Same PropertyID rule as the other reads: the parameter is sent only for a
                ' configured value above 1.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If

                ' Failures are handled as in RetrievePostingsByTicketNumber: logged, and Nothing
                ' returned.
                retList = GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePostingsByTicketNumber"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return retList
        End Function

        ''' <summary>
        ''' Fetches one scalar amount for a ticket and paid time through htl.GetHotelPostingAmount
        ''' and converts it to Decimal. Exceptions are logged and rethrown rather than hidden.
        ''' </summary>
        Public Function GetHotelPostingAmount(ByVal TicketNumber As String, ByVal PaidDateTime As DateTime, Optional ByVal ConnectionString As String = "", Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Decimal
            Dim result As String
            Dim amount As Decimal = 0
            Dim cmd As SqlClient.SqlCommand = Nothing

            Try
                cmd = New SqlClient.SqlCommand("htl.GetHotelPostingAmount")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' This overload infers the parameter type from the String value, unlike the
                ' explicitly typed parameters elsewhere.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))
                ' The time is sent as text in a fixed invariant-culture "yyyy-MM-dd HH:mm:ss"
                ' layout, so the string doesn't change with the server's regional settings;
                ' fractional seconds are dropped.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@PaidDateTime", SqlDbType.NVarChar)).Value = PaidDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If

                ' The connection-string overload is used only when a non-empty string was given;
                ' otherwise execution depends on the connection attached above, if any.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    result = GetValueFromCommand(cmd, ConnectionString)
                Else
                    result = GetValueFromCommand(cmd)
                End If

                ' In VB a Nothing string compares equal to String.Empty, so both an empty and a
                ' missing result take the Else branch. Assigning Nothing to a Decimal yields 0, so
                ' "no value" and a real zero amount both return 0.
                If result <> String.Empty Then
                    amount = Convert.ToDecimal(result)
                Else
                    amount = Nothing
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, PostingHandler.", "GetHotelPostingAmount"), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return amount
        End Function

        Public Function AddUpdateOrDeleteHotelRegistration(ByVal Registration As HotelRegistration, ByVal Action As CommonUtilities.Enums.Actions, ByRef ErrorID As Integer, Optional ByVal Connection As SqlClient.SqlConnection = Nothing, Optional ByVal transaction As SqlClient.SqlTransaction = Nothing) As Boolean
            Dim bResult As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try
                If transaction Is Nothing Then
                    cmd = New SqlClient.SqlCommand("htl.AddUpdateOrDeleteHotelRegistration")

                    If Connection IsNot Nothing Then
                        cmd.Connection = Connection
                    End If
                Else
                    cmd = New SqlClient.SqlCommand("htl.AddUpdateOrDeleteHotelRegistration", Connection, transaction)
                End If

                cmd.Parameters.Add(New SqlClient.SqlParameter("@RegistrationID", SqlDbType.BigInt)).Value = Registration.RegistrationID
                ' As with postings, Delete sends only the key, @Action and the fixed output and
                ' user parameters.
                If Action <> CommonUtilities.Enums.Actions.Delete Then
                    cmd.Parameters.Add("@GuestName", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Registration.GuestName)
                    cmd.Parameters.Add("@RoomNumber", SqlDbType.NVarChar, 20).Value = Registration.RoomNumber
                    cmd.Parameters.Add("@RegistrationNumber", SqlDbType.NVarChar, 20).Value = Registration.RegistrationNumber
                    cmd.Parameters.Add("@RoomStatus", SqlDbType.NVarChar, 1).Value = Registration.RoomStatus
                    cmd.Parameters.Add("@GroupCode", SqlDbType.NVarChar, 50).Value = Registration.GroupCode
                    ' SqlDbType.Date keeps only the calendar date, so any time-of-day in
                    ' ArrivalDate or DepartureDate is not stored through this path.
                    cmd.Parameters.Add("@ArrivalDate", SqlDbType.Date).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Registration.ArrivalDate)
                    cmd.Parameters.Add("@DepartureDate", SqlDbType.Date).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Registration.DepartureDate)
                    cmd.Parameters.Add("@PlayerCardNumber", SqlDbType.NVarChar, 20).Value = Registration.PlayerCardNumber
                    cmd.Parameters.Add("@RoomKey", SqlDbType.NVarChar, 100).Value = Registration.RoomKey
                    cmd.Parameters.Add("@GarageStatus", SqlDbType.NVarChar, 3).Value = Registration.GarageStatus
                    cmd.Parameters.Add("@RoomKeyStatus", SqlDbType.NVarChar, 1).Value = Registration.RoomKeyStatus
                    ' @HotelID is sent only for a positive value; zero or negative leaves the
                    ' parameter out entirely.
                    If Registration.HotelID > 0 Then
                        cmd.Parameters.Add("@HotelID", SqlDbType.Int).Value = Registration.HotelID
                    End If
                    'PropertyID added
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    ' Here PropertyID is added only inside the non-Delete branch, so a Delete
                    ' never carries it.
                    If _PropertyID > 1 Then
                        cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If
                End If
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' An empty user name is sent because the registration has no field that plays the
                ' PostedBy role.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = ""
                cmd.CommandType = CommandType.StoredProcedure

                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' ErrorNumber 0 with a positive RowCount is the only success path; 100
                            ' goes back through ErrorID and other numbers are logged in detail.
                            ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        bResult = True
                                        If Action = Enums.Actions.Add Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - Registration added.")
                                                ' The new key is written back into the caller's
                                                ' object so it can be used right away in follow-up
                                                ' calls.
                                                Registration.RegistrationID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        bResult = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                bResult = False
                                _log.Info("Registration add/update Falied")
                                If ErrorNumber = 100 Then
                                    ErrorID = ErrorNumber
                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteHotelRegistration",
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))

                                    End If
                                End If
                            End If
                        Else
                            bResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteHotelRegistration"))
                        End If
                    Else
                        bResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteHotelRegistration"))
                    End If
                Else
                    bResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS variable is nothing", "AddUpdateOrDeleteHotelRegistration"))
                End If
            Catch ex As Exception
                ' The exception is rethrown after logging, so callers see the database failure
                ' directly.
                _log.Error(String.Format("An error ocurred on method {0}, PostingDAL.", "AddUpdateOrDeleteHotelRegistration"), ex)
                bResult = False
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return bResult
        End Function

        ''' <summary>
        ''' Writes a registration through the same procedure as AddUpdateOrDeleteHotelRegistration
        ''' but sends a different field set: ClaimCheck and BagsCount, with DepartureDate as
        ''' DateTime. It omits ArrivalDate, PlayerCardNumber, RoomKey, GarageStatus and
        ''' RoomKeyStatus. Each field is logged before being added. Unlike the other registration
        ''' writer, exceptions are logged and swallowed, so every failure, including a null
        ''' Registration, comes back as False.
        ''' </summary>
        Public Function AddUpdateOrDeleteHotelRegistrationBellDesk(ByVal Registration As HotelRegistration, ByVal Action As CommonUtilities.Enums.Actions, ByRef ErrorID As Integer, Optional ByVal Connection As SqlClient.SqlConnection = Nothing, Optional ByVal transaction As SqlClient.SqlTransaction = Nothing) As Boolean
            Dim bResult As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try
                _log.Info("Entering AddUpdateOrDeleteHotelRegistrationBellDesk.")
                ' Exit Function returns the Boolean default, False. Finally still runs, but cmd
                ' and ds are still Nothing at this point.
                If Registration Is Nothing Then
                    _log.Info(String.Format("An error ocurred on method {0}, Registration is nothing.", "AddUpdateOrDeleteHotelRegistrationBellDesk"))
                    Exit Function
                End If
                If transaction Is Nothing Then
                    cmd = New SqlClient.SqlCommand("htl.AddUpdateOrDeleteHotelRegistration")

                    If Connection IsNot Nothing Then
                        cmd.Connection = Connection
                        _log.Error("Adding connection to cmd.")
                    End If
                Else
                    cmd = New SqlClient.SqlCommand("htl.AddUpdateOrDeleteHotelRegistration", Connection, transaction)
                End If

                If Registration.RegistrationID > 0 Then
                    _log.Info(String.Format("Registration.RegistrationID: {0}", Registration.RegistrationID))
                Else
                    _log.Info(String.Format("Registration.RegistrationID < 0"))
                End If
                ' The key is sent for every action; for Add it is whatever value the object
                ' currently holds, and the stored value comes back through @Identity.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RegistrationID", SqlDbType.BigInt)).Value = Registration.RegistrationID
                If Action <> CommonUtilities.Enums.Actions.Delete Then
                    _log.Info(String.Format("Registration.RegistrationID: {0}", Registration.RegistrationID))

                    cmd.Parameters.Add("@GuestName", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Registration.GuestName)
                    _log.Info(String.Format("Registration.RoomNumber: {0}", Registration.RoomNumber))

                    cmd.Parameters.Add("@RoomNumber", SqlDbType.NVarChar, 20).Value = Registration.RoomNumber
                    _log.Info(String.Format("Registration.RegistrationNumber: {0}", Registration.RegistrationNumber))

                    cmd.Parameters.Add("@RegistrationNumber", SqlDbType.NVarChar, 20).Value = Registration.RegistrationNumber
                    _log.Info(String.Format("Registration.RoomStatus: {0}", Registration.RoomStatus))

                    cmd.Parameters.Add("@RoomStatus", SqlDbType.NVarChar, 1).Value = Registration.RoomStatus
                    _log.Info(String.Format("Registration.GroupCode: {0}", Registration.GroupCode))

                    cmd.Parameters.Add("@GroupCode", SqlDbType.NVarChar, 50).Value = Registration.GroupCode
                    _log.Info(String.Format("Registration.DepartureDate: {0}", Registration.DepartureDate))

                    ' DateTime keeps the time of day, unlike the Date-typed @DepartureDate in
                    ' AddUpdateOrDeleteHotelRegistration.
                    cmd.Parameters.Add("@DepartureDate", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Registration.DepartureDate)
                    _log.Info(String.Format("Registration.ClaimCheck: {0}", Registration.ClaimCheck))

                    cmd.Parameters.Add("@ClaimCheck", SqlDbType.NVarChar, 50).Value = Registration.ClaimCheck
                    _log.Info(String.Format("Registration.BagsCount: {0}", Registration.BagsCount))

                    cmd.Parameters.Add("@BagsCount", SqlDbType.Int).Value = Registration.BagsCount
                    _log.Info(String.Format("Registration.HotelID: {0}", Registration.HotelID))

                    ' Same rule as the other writer: a HotelID of 0 or below leaves @HotelID out.
                    If Registration.HotelID > 0 Then
                        cmd.Parameters.Add("@HotelID", SqlDbType.Int).Value = Registration.HotelID
                    End If
                    _log.Info(String.Format("Registration.PropertyID: {0}", Registration.BagsCount))

                    'PropertyID added
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    ' PropertyID is added for non-Delete actions only, and only when the
                    ' configured value is above 1.
                    If _PropertyID > 1 Then
                        cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If
                End If
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' An empty user name is sent, as in the other registration writer.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = ""
                _log.Info("cmd.CommandType = CommandType.StoredProcedure")
                cmd.CommandType = CommandType.StoredProcedure
                _log.Info("ds = GetDataSetFromCommand(cmd)")
                ' The command goes out without a connection string, so it uses the connection
                ' attached above when one was supplied.
                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        bResult = True
                                        If Action = Enums.Actions.Add Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - Registration added.")
                                                ' On a successful Add, RegistrationID is replaced
                                                ' with the identity the procedure produced.
                                                Registration.RegistrationID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        bResult = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                bResult = False
                                _log.Info("Registration add/update Falied")
                                ' ErrorNumber 100 is handed back through ErrorID; every other
                                ' nonzero number is logged with the row's error detail.
                                If ErrorNumber = 100 Then
                                    ErrorID = ErrorNumber
                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteHotelRegistration",
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))

                                    End If
                                End If
                            End If
                        Else
                            bResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteHotelRegistrationBellDesk"))
                        End If
                    Else
                        bResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteHotelRegistrationBellDesk"))
                    End If
                Else
                    bResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, PostingDAL. DS variable is nothing", "AddUpdateOrDeleteHotelRegistrationBellDesk"))
                End If
            Catch ex As Exception
                ' No rethrow here: the failure is visible only in the log and in the False result.
                _log.Error(String.Format("An error ocurred on method {0}, PostingDAL.", "AddUpdateOrDeleteHotelRegistrationBellDesk"), ex)
                bResult = False
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return bResult
        End Function

        Public Function RetrieveHotelRegistrations(Optional ByVal RegistrationID As Long = -1, Optional ByVal RoomNumber As String = "", Optional ByVal RegistrationNumber As String = "", Optional ByVal Name As String = "", Optional ByVal HotelID As Integer = -1, Optional ByVal RoomKey As String = "", Optional ByVal IsRoomKey As Boolean = False, Optional ByVal Connection As SqlClient.SqlConnection = Nothing) As List(Of HotelRegistration)
            Dim Registrations As List(Of HotelRegistration)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("htl.RetrieveHotelRegistrations")
                If Connection IsNot Nothing Then
                    cmd.Connection = Connection
                End If
                cmd.CommandType = CommandType.StoredProcedure
                ' A RegistrationID of -1 means "no filter"; any other value, including 0, is sent.
                If RegistrationID <> -1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RegistrationID", SqlDbType.BigInt)).Value = RegistrationID
                End If
                If RoomNumber <> "" Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RoomNumber", SqlDbType.NVarChar)).Value = RoomNumber
                End If
                If RegistrationNumber <> "" Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RegistrationNumber", SqlDbType.NVarChar)).Value = RegistrationNumber
                End If
                If Name <> "" Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Name", SqlDbType.NVarChar)).Value = Name
                End If
                If HotelID <> -1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@HotelID", SqlDbType.Int)).Value = HotelID
                End If
                If RoomKey <> "" Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RoomKey", SqlDbType.NVarChar)).Value = RoomKey
                End If
                ' The room-key flag filters with @RoomStatus = "K" rather than passing the RoomKey
                ' text.
                If IsRoomKey Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RoomStatus", SqlDbType.NVarChar)).Value = "K"
                End If

                'PropertyID added
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ' The explicit type argument makes the helper build HotelRegistration objects from
                ' the rows.
                Registrations = GetListFromCommand(Of HotelRegistration)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveHotelRegistrations"), ex)
                Registrations = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return Registrations
        End Function

        Public Function RetrieveHotelRegistrationsForSearch(Optional ByVal Name As String = "", Optional ByVal RoomStatus As String = "I", Optional ByVal SearchField As String = "") As DataTable
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Dim dt As DataTable = Nothing
            Try
                cmd = New SqlClient.SqlCommand("htl.RetrieveHotelRegistrations")
                cmd.CommandType = CommandType.StoredProcedure

                ' An empty Name adds no text filter in any branch, so the query is then limited
                ' only by RoomStatus and PropertyID.
                If String.IsNullOrEmpty(SearchField) Then
                    If Name <> "" Then
                        cmd.Parameters.Add(New SqlClient.SqlParameter("@Name", SqlDbType.NVarChar)).Value = Name
                    End If
                Else
                    If SearchField = "Name" Then
                        If Name <> "" Then
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@Name", SqlDbType.NVarChar)).Value = Name
                        End If
                    Else
                        If Name <> "" Then
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@RoomNumber", SqlDbType.NVarChar)).Value = Name
                        End If
                    End If
                End If


                cmd.Parameters.Add(New SqlClient.SqlParameter("@RoomStatus", SqlDbType.NVarChar)).Value = RoomStatus
                'PropertyID added
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                ds = GetDataSetFromCommand(cmd)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' Copy detaches the table from the DataSet, which Finally disposes before
                        ' the table is returned.
                        dt = ds.Tables(0).Copy
                    End If
                End If

            Catch ex As Exception
                ' The exception is logged and Nothing returned, so the caller can't tell a failure
                ' from an empty result unless it checks the log.
                _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveHotelRegistrations"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return dt
        End Function
        ''' <summary>
        ''' Writes each tax amount for one posting through htl.UpdatePostingTaxAmount, one call per
        ''' list entry on a single reused command. Every call must return the scalar "1". Any other
        ''' result marks the run as failed, but the loop still carries on, so all entries are
        ''' attempted. For example, with three taxes where the second returns "0", all three calls
        ''' run and the method returns False. An empty list makes no calls and returns True. The
        ''' method opens no transaction, so earlier calls keep their effect even if a later one
        ''' fails.
        ''' </summary>
        Public Function UpdatePostingTaxes(lPostingID As Long, Taxes As List(Of TicketTaxesInformation), Optional conn_string As String = "") As Boolean
            Dim err As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing

            Try
                cmd = New SqlClient.SqlCommand("htl.UpdatePostingTaxAmount")
                cmd.CommandType = CommandType.StoredProcedure
                For iAux As Integer = 0 To Taxes.Count - 1
                    ' Parameters are cleared on each pass because the same command object is
                    ' reused; without this the second call would try to add duplicate parameter
                    ' names.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PostingID", SqlDbType.BigInt)).Value = lPostingID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes(iAux).TaxID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes(iAux).Amount
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes(iAux).ApplyOrder

                    ' The comparison is done on the string form of the scalar, so only exactly "1"
                    ' counts as success.
                    If GetValueFromCommand(cmd, conn_string) <> "1" Then
                        err = True
                    End If

                Next
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, PostingDAL.", "UpdatePostingTaxes"), ex)
                ' An exception ends the loop at once; taxes already written stay written, and the
                ' exception reaches the caller after logging.
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return Not err
        End Function

        Public Function UpdateRoomKeyGarageStatus(RegistrationID As Integer, Status As String) As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Dim bResult As Boolean

            Try

                ' The brackets quote the procedure name; they don't change which procedure runs.
                cmd = New SqlClient.SqlCommand("htl.[UpdateRoomKeyGarageStatus]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                ' A RegistrationID of 0 or below leaves @RegistrationID out, so the procedure runs
                ' with only @GarageStatus and @RowCount.
                If RegistrationID > 0 Then
                    cmd.Parameters.Add("@RegistrationID", SqlDbType.Int).Value = RegistrationID
                End If
                cmd.Parameters.Add("@GarageStatus", SqlDbType.NVarChar).Value = Status
                ' Only @RowCount is declared as output here; there is no @Identity because nothing
                ' is inserted.
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim ErrorNumber As Integer = ds.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        bResult = True
                                    Else
                                        bResult = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                bResult = False
                                _log.Info("Update Room Key Garage Status failed.")
                                ' ErrorNumber 100 returns False with only the info-level message
                                ' above. This method has no ErrorID argument, so the number isn't
                                ' passed back to the caller.
                                If ErrorNumber = 100 Then
                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, garagestatus. ErrorNumber:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "UpdateRoomKeyGarageStatus",
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                                    CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))


                                    End If
                                End If
                            End If
                        Else
                            bResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, garagestatus. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "UpdateRoomKeyGarageStatus"))
                        End If
                    Else
                        bResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, garagestatus. DS.Tables = 0, expecting > 0 ", "UpdateRoomKeyGarageStatus"))
                    End If
                Else
                    bResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, garagestatus. DS variable is nothing", "UpdateRoomKeyGarageStatus"))
                End If

            Catch ex As Exception

                ' The log entry names the reflected type and this method instead of a fixed
                ' string.
                _log.Error(String.Format("{0} - {1}.", Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName, Reflection.MethodBase.GetCurrentMethod.Name), ex)
                bResult = False
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return bResult
        End Function
#End Region

    End Class
End Namespace
