' Reads and writes reservation records through stored procedures in the res schema. Each method
' builds one SqlCommand, hands it to GetDataSetFromCommand, and then either maps the returned
' DataSet or inspects it. Lookups all go through res.RetrieveReservations with different filter
' parameters and turn the first table into Reservation objects. Writes go through
' res.AddUpdateOrDeleteReservations, whose first result row carries an error number, while the
' @RowCount and @Identity output parameters report the rows affected and the new key. Callers may
' pass their own connection and transaction, and every method disposes its command in Finally.
' Failures are written to _log, and the two write methods differ in whether they rethrow or report
' through ErrorID.
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ValetHandler

    ''' <summary>
    ''' Apart from _PropertyID, which the write method overwrites from configuration on every
    ''' non-delete call, each call builds and disposes its own command and DataSet. Calls therefore
    ''' share no command or result objects.
    ''' </summary>
    Public Class ReservationsDAL
        Inherits CommonUtilities.GenericDALv2(Of Reservation)

        Public Function RetrieveReservations(Optional ByVal ReservationID As Long = -1, Optional ByVal ReservationNumber As String = "", Optional ByVal conn As SqlConnection = Nothing, Optional ByVal ConnectionString As String = "", Optional ReservationBarCode As String = "") As List(Of Reservation)
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing
            Dim _List As List(Of Reservation) = Nothing

            Try
                _Cmd = New SqlCommand("res.RetrieveReservations")
                _Cmd.CommandType = CommandType.StoredProcedure
                ' The caller's connection is attached only when one is given. Otherwise the
                ' connection is left to GetDataSetFromCommand, steered by ConnectionString below.
                If conn IsNot Nothing Then _Cmd.Connection = conn
                ' Zero and negative IDs, including the default -1, count as "not given", and no
                ' @ReservationID parameter is added.
                If ReservationID > 0 Then _Cmd.Parameters.Add(New SqlParameter("@ReservationID", SqlDbType.BigInt)).Value = ReservationID
                If ReservationNumber <> "" Then _Cmd.Parameters.Add(New SqlParameter("@ReservationNumber", SqlDbType.NVarChar, 100)).Value = ReservationNumber
                ' The barcode filter uses the parameter name @Barcode, the same name
                ' RetrieveReservationByBarcode sends to this procedure.
                If ReservationBarCode <> "" Then _Cmd.Parameters.Add(New SqlParameter("@Barcode", SqlDbType.NVarChar, 100)).Value = ReservationBarCode

                ' A non-empty ConnectionString selects the two-argument GetDataSetFromCommand
                ' call. An empty or Nothing string falls back to the one-argument call.
                If String.IsNullOrEmpty(ConnectionString) = False Then
                    _DS = GetDataSetFromCommand(_Cmd, ConnectionString)
                Else
                    _DS = GetDataSetFromCommand(_Cmd)
                End If

                If _DS IsNot Nothing Then
                    If _DS.Tables.Count > 0 Then
                        ' Only the first table is mapped; any further tables the procedure returns
                        ' are ignored.
                        _List = CommonUtilities.ConnectionHelper.ConvertToList(Of Reservation)(_DS.Tables(0))
                    End If
                End If
            Catch ex As Exception
                ' Logs the full type name and method name together with the exception. The error
                ' is swallowed, so the caller sees Nothing, exactly as when no table came back.
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                _List = Nothing
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing

                ' The list has already been built from the table by this point, so releasing the
                ' DataSet does not affect the returned objects.
                If _DS IsNot Nothing Then _DS.Dispose()
                _DS = Nothing
            End Try

            Return _List
        End Function

        ''' <summary>
        ''' Returns the raw DataSet from res.RetrieveReservationsByLotID rather than Reservation
        ''' objects. The DataSet is not disposed here, so the caller owns it and must dispose it. On
        ''' an exception the result is Nothing, because _DS is only assigned by the fetch itself.
        ''' </summary>
        Public Function RetrieveReservationsByLotID(ByVal LotID As String, Optional ByVal conn As SqlConnection = Nothing) As DataSet
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing

            Try
                _Cmd = New SqlCommand("res.RetrieveReservationsByLotID")
                _Cmd.CommandType = CommandType.StoredProcedure
                ' LotID is sent as NVarChar(50) whatever its value, including an empty string; no
                ' value is skipped as it is in RetrieveReservations.
                _Cmd.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar, 50)).Value = LotID

                _DS = GetDataSetFromCommand(_Cmd)
            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing
            End Try

            Return _DS
        End Function

        Public Function AddUpdateOrDeleteReservation(ByRef Reservation As Reservation, ByVal Action As CommonUtilities.Enums.Actions, ByVal UserName As String, ByRef ErrorID As Integer, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal transaction As SqlTransaction = Nothing) As Boolean
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing
            Dim Result As Boolean

            Try
                ' With a transaction, the command is created already bound to conn and the
                ' transaction, so it runs inside the caller's unit of work. A SqlTransaction
                ' belongs to its connection, so conn has to be the connection the transaction was
                ' started on.
                If transaction Is Nothing Then
                    _Cmd = New SqlCommand("res.AddUpdateOrDeleteReservations")
                Else
                    _Cmd = New SqlCommand("res.AddUpdateOrDeleteReservations", conn, transaction)
                End If

                ' Assigning conn again keeps any transaction already set. Without a transaction,
                ' this is the only place the caller's connection is attached.
                If conn IsNot Nothing Then _Cmd.Connection = conn

                ' ReservationID and ReservationNumber are the only record fields sent for a
                ' delete. For a create, the ID is still sent as it currently stands on the object.
                _Cmd.Parameters.Add(New SqlParameter("@ReservationID", SqlDbType.BigInt)).Value = Reservation.ReservationID
                ' The number is declared NVarChar(13) here, whereas the local variant declares it
                ' NVarChar(100).
                _Cmd.Parameters.Add("@ReservationNumber", SqlDbType.NVarChar, 13).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.ReservationNumber)

                ' Every other reservation field is added only for creates and updates. A delete
                ' sends just the two key fields plus the trailing action, output and user
                ' parameters.
                If Action <> CommonUtilities.Enums.Actions.Delete Then
                    ' ReservationDate and ReturnDate are SmallDateTime, which stores values only
                    ' to the minute, while BookedDateTime and ArrivalDateTime are full DateTime.
                    ' Each date passes through CheckSqlDateTime before it reaches its parameter.
                    _Cmd.Parameters.Add("@ReservationDate", SqlDbType.SmallDateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.ReservationDate)
                    _Cmd.Parameters.Add("@BookedDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.BookedDateTime)
                    _Cmd.Parameters.Add("@CustomerFirstName", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerFirstName)
                    _Cmd.Parameters.Add("@CustomerLastName", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerLastName)
                    _Cmd.Parameters.Add("@CustomerTitle", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerTitle)
                    _Cmd.Parameters.Add("@License", SqlDbType.NVarChar, 10).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.License)
                    _Cmd.Parameters.Add("@LicenseStateAbbrev", SqlDbType.NVarChar, 5).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.LicenseStateAbbrev)
                    _Cmd.Parameters.Add("@MakeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.MakeID)
                    _Cmd.Parameters.Add("@ModelID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.ModelID)
                    _Cmd.Parameters.Add("@ColorID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.ColorID)
                    _Cmd.Parameters.Add("@SpecialRateID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.SpecialRateID)
                    _Cmd.Parameters.Add("@ReturnDate", SqlDbType.SmallDateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.ReturnDate)
                    ' IsPrePaid and PrePaidAmount are assigned directly, without a CheckSql
                    ' helper, unlike the surrounding fields.
                    _Cmd.Parameters.Add("@IsPrePaid", SqlDbType.Bit).Value = Reservation.IsPrePaid
                    _Cmd.Parameters.Add("@PrePaidAmount", SqlDbType.Money).Value = Reservation.PrePaidAmount
                    _Cmd.Parameters.Add("@CCNumber", SqlDbType.NVarChar, 16).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CCNumber)
                    _Cmd.Parameters.Add("@CCExpDate", SqlDbType.NVarChar, 4).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CCExpDate)
                    _Cmd.Parameters.Add("@CustomerEmailAddress", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerEmailAddress)
                    _Cmd.Parameters.Add("@Airline", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.Airline)
                    _Cmd.Parameters.Add("@FlightNumber", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FlightNumber)
                    _Cmd.Parameters.Add("@FrequentFlyerNumber", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FrequentFlyerNumber)
                    _Cmd.Parameters.Add("@FrequentFlyerFirstName", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FrequentFlyerFirstName)
                    _Cmd.Parameters.Add("@FrequentFlyerLastName", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FrequentFlyerLastName)
                    ' This method sends LotID and the master driver and vehicle IDs. The local
                    ' variant sends local driver and vehicle keys, status and other keys instead
                    ' of LotID.
                    _Cmd.Parameters.Add("@LotID", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.LotID)
                    _Cmd.Parameters.Add("@MasterDriverID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.MasterDriverID)
                    _Cmd.Parameters.Add("@MasterVehicleID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.MasterVehicleID)
                    _Cmd.Parameters.Add("@BarCode", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.BarCode)
                    _Cmd.Parameters.Add("@AirlineDeparture", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.AirlineDeparture)
                    _Cmd.Parameters.Add("@FlightNumberDeparture", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FlightNumberDeparture)

                    ' A CompanyID of zero or less leaves @CompanyID out of the call entirely
                    ' instead of sending a zero.
                    If Reservation.CompanyID > 0 Then
                        _Cmd.Parameters.Add("@CompanyID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.CompanyID)
                    End If

                    ' VB string comparison treats Nothing as equal to "", so a Nothing CompanyName
                    ' is skipped just like an empty one.
                    If Reservation.CompanyName <> "" Then
                        ' Declared without a size, so ADO.NET infers the parameter size from the
                        ' value that is sent.
                        _Cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CompanyName)
                    End If
                    _Cmd.Parameters.Add("@ArrivalDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.ArrivalDateTime)
                    _Cmd.Parameters.Add("@CCToken", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CCToken)
                    ' Reads PropertyID from configuration on every non-delete call, with "1" as
                    ' the fallback argument, and stores it in the shared _PropertyID.
                    _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                    ' @PropertyID is added only for values above 1, so a configured value of 1
                    ' leaves the parameter out of the call.
                    If _PropertyID > 1 Then
                        _Cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If
                End If

                ' The Actions value is sent as an Int. The same value decided above whether the
                ' field parameters were added.
                _Cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are output parameters. @Identity is NVarChar(36) text,
                ' which is converted with CLng after a create.
                _Cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                _Cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.NVarChar, 36)).Direction = ParameterDirection.Output
                _Cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                _Cmd.CommandType = CommandType.StoredProcedure

                ' SQL Server output parameter values become readable only once the results have
                ' been read. That is why @RowCount and @Identity are checked after this fetch and
                ' not before.
                _DS = GetDataSetFromCommand(_Cmd)

                If _DS IsNot Nothing Then
                    If _DS.Tables.Count > 0 Then
                        If _DS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table is a status row, where ErrorNumber
                            ' 0 means success. A DBNull or non-numeric value here makes CInt
                            ' throw, which goes to the Catch and is rethrown.
                            Dim _ErrorNumber As Integer = CInt(_DS.Tables(0).Rows(0)("ErrorNumber"))
                            If _ErrorNumber = 0 Then
                                If _Cmd.Parameters.Contains("@RowCount") = True Then
                                    ' Example: ErrorNumber 0 with @RowCount 1 gives True, while
                                    ' ErrorNumber 0 with @RowCount 0 gives False and a warning. A
                                    ' DBNull @RowCount makes CInt throw.
                                    If CInt(_Cmd.Parameters("@RowCount").Value) > 0 Then
                                        Result = True
                                        If Action = CommonUtilities.Enums.Actions.Create Then
                                            If _Cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - Registration saved.")
                                                ' Example: an @Identity returned as "1057" sets
                                                ' Reservation.ReservationID to 1057, so the caller's
                                                ' object carries its new key after the call.
                                                ' Non-numeric text here makes CLng throw.
                                                Reservation.ReservationID = CLng(_Cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        Result = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                Result = False
                                _log.Info("Registration change Failed")
                                ' Error number 100 is handed back through ErrorID with no further
                                ' logging. Any other nonzero number is logged with the severity,
                                ' state, procedure, line and message columns of the same row, and
                                ' ErrorID is left as the caller passed it.
                                If _ErrorNumber = 100 Then
                                    ErrorID = _ErrorNumber
                                Else
                                    If _DS.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteReservations", CStr(_DS.Tables(0).Rows(0)("ErrorNumber")), CStr(_DS.Tables(0).Rows(0)("ErrorSeverity")), CStr(_DS.Tables(0).Rows(0)("ErrorState")), CStr(_DS.Tables(0).Rows(0)("ErrorProcedure")), CStr(_DS.Tables(0).Rows(0)("ErrorLine")), CStr(_DS.Tables(0).Rows(0)("ErrorMessage"))))
                                    End If
                                End If
                            End If
                        Else
                            ' An empty status table, a DataSet with no tables and a Nothing
                            ' DataSet each return False with their own log message, so the three
                            ' cases can be told apart in the log.
                            Result = False
                            _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteReservations"))
                        End If
                    Else
                        Result = False
                        _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteReservations"))
                    End If
                Else
                    Result = False
                    _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. DS variable is nothing", "AddUpdateOrDeleteReservations"))
                End If
            Catch ex As Exception
                ' Unlike the read methods, this one rethrows after logging, so the caller sees the
                ' exception rather than a False result. The Finally block still disposes the
                ' command and the DataSet.
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                Result = False
                Throw
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing

                If _DS IsNot Nothing Then _DS.Dispose()
                _DS = Nothing
            End Try

            Return Result
        End Function


        ''' <summary>
        ''' Uses the same status-row and output-parameter rules as AddUpdateOrDeleteReservation, but
        ''' never rethrows. Failures come back as False, with ErrorID as text: "100" for error
        ''' number 100, a formatted description for other error numbers, or the exception text. It
        ''' also takes its own connection string and sends a different set of fields.
        ''' </summary>
        Public Function AddUpdateOrDeleteReservationLocal(ByRef Reservation As Reservation, ByVal Action As CommonUtilities.Enums.Actions, ByVal UserName As String, ByRef ErrorID As String, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal transaction As SqlTransaction = Nothing, Optional ConnectionString As String = "") As Boolean
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing
            Dim Result As Boolean


            Try
                ' The connection and transaction are bound the same way as in
                ' AddUpdateOrDeleteReservation, so a transaction must belong to conn.
                If transaction Is Nothing Then
                    _Cmd = New SqlCommand("res.AddUpdateOrDeleteReservations")
                Else
                    _Cmd = New SqlCommand("res.AddUpdateOrDeleteReservations", conn, transaction)
                End If

                If conn IsNot Nothing Then _Cmd.Connection = conn

                _Cmd.Parameters.Add(New SqlParameter("@ReservationID", SqlDbType.BigInt)).Value = Reservation.ReservationID
                ' The number is declared NVarChar(100) here.
                _Cmd.Parameters.Add("@ReservationNumber", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.ReservationNumber)

                If Action <> CommonUtilities.Enums.Actions.Delete Then
                    _Cmd.Parameters.Add("@ReservationDate", SqlDbType.SmallDateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.ReservationDate)
                    _Cmd.Parameters.Add("@BookedDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.BookedDateTime)
                    _Cmd.Parameters.Add("@CustomerFirstName", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerFirstName)
                    _Cmd.Parameters.Add("@CustomerLastName", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerLastName)
                    _Cmd.Parameters.Add("@CustomerTitle", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerTitle)
                    _Cmd.Parameters.Add("@License", SqlDbType.NVarChar, 10).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.License)
                    _Cmd.Parameters.Add("@LicenseStateAbbrev", SqlDbType.NVarChar, 5).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.LicenseStateAbbrev)
                    _Cmd.Parameters.Add("@MakeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.MakeID)
                    _Cmd.Parameters.Add("@ModelID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.ModelID)
                    _Cmd.Parameters.Add("@ColorID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.ColorID)
                    _Cmd.Parameters.Add("@SpecialRateID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Reservation.SpecialRateID)
                    _Cmd.Parameters.Add("@ReturnDate", SqlDbType.SmallDateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.ReturnDate)
                    _Cmd.Parameters.Add("@IsPrePaid", SqlDbType.Bit).Value = Reservation.IsPrePaid
                    _Cmd.Parameters.Add("@PrePaidAmount", SqlDbType.Money).Value = Reservation.PrePaidAmount
                    _Cmd.Parameters.Add("@CCNumber", SqlDbType.NVarChar, 16).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CCNumber)
                    _Cmd.Parameters.Add("@CCExpDate", SqlDbType.NVarChar, 4).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CCExpDate)
                    _Cmd.Parameters.Add("@CustomerEmailAddress", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CustomerEmailAddress)
                    _Cmd.Parameters.Add("@Airline", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.Airline)
                    _Cmd.Parameters.Add("@FlightNumber", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FlightNumber)
                    _Cmd.Parameters.Add("@FrequentFlyerNumber", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FrequentFlyerNumber)
                    _Cmd.Parameters.Add("@FrequentFlyerFirstName", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FrequentFlyerFirstName)
                    _Cmd.Parameters.Add("@FrequentFlyerLastName", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FrequentFlyerLastName)
                    ' In place of LotID, this variant sends the master company and reservation
                    ' keys, the local driver and vehicle keys, Status and ParkingTransID,
                    ' alongside the master driver and vehicle IDs. It never adds @PropertyID.
                    _Cmd.Parameters.Add("@MasterCompanyID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.MasterCompanyID)
                    _Cmd.Parameters.Add("@MasterReservationID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.MasterReservationID)
                    _Cmd.Parameters.Add("@DriverID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.DriverID)
                    _Cmd.Parameters.Add("@VehicleID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.VehicleID)
                    _Cmd.Parameters.Add("@BarCode", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.BarCode)
                    ' Same omission rule as the other write method: @CompanyID is sent only above
                    ' zero, and @CompanyName only when it is non-empty.
                    If Reservation.CompanyID > 0 Then
                        _Cmd.Parameters.Add("@CompanyID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.CompanyID)
                    End If
                    If Reservation.CompanyName <> "" Then
                        _Cmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CompanyName)
                    End If
                    _Cmd.Parameters.Add("@ArrivalDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Reservation.ArrivalDateTime)
                    _Cmd.Parameters.Add("@CCToken", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.CCToken)
                    _Cmd.Parameters.Add("@Status", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.Status)
                    _Cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.ParkingTransID)
                    _Cmd.Parameters.Add("@AirlineDeparture", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.AirlineDeparture)
                    _Cmd.Parameters.Add("@FlightNumberDeparture", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Reservation.FlightNumberDeparture)
                    _Cmd.Parameters.Add("@MasterDriverID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.MasterDriverID)
                    _Cmd.Parameters.Add("@MasterVehicleID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlBigInt(Reservation.MasterVehicleID)
                End If

                _Cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                _Cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                _Cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.NVarChar, 36)).Direction = ParameterDirection.Output
                _Cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                _Cmd.CommandType = CommandType.StoredProcedure

                ' ConnectionString is always passed, even when empty, so this call always uses the
                ' two-argument GetDataSetFromCommand. RetrieveReservations, by contrast, switches
                ' calls based on whether the string is empty.
                _DS = GetDataSetFromCommand(_Cmd, ConnectionString)

                If _DS IsNot Nothing Then
                    If _DS.Tables.Count > 0 Then
                        If _DS.Tables(0).Rows.Count > 0 Then
                            Dim _ErrorNumber As Integer = CInt(_DS.Tables(0).Rows(0)("ErrorNumber"))
                            If _ErrorNumber = 0 Then
                                If _Cmd.Parameters.Contains("@RowCount") = True Then
                                    If CInt(_Cmd.Parameters("@RowCount").Value) > 0 Then
                                        Result = True
                                        If Action = CommonUtilities.Enums.Actions.Create Then
                                            If _Cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - Registration saved.")
                                                Reservation.ReservationID = CLng(_Cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        Result = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                Result = False
                                _log.Info("Registration change Failed")
                                If _ErrorNumber = 100 Then
                                    ' Example: a status row with ErrorNumber 100 yields ErrorID
                                    ' "100" and a False result.
                                    ErrorID = CStr(_ErrorNumber)
                                Else
                                    If _DS.Tables(0).Rows.Count > 0 Then
                                        ' The same formatted text goes into ErrorID and into the
                                        ' log, so the caller receives the procedure's own error
                                        ' message. A DBNull in any of these columns makes CStr
                                        ' throw, and the Catch then replaces ErrorID with the
                                        ' exception text.
                                        ErrorID = String.Format("An error ocurred on method {0}, ValetDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteReservationsLocal", CStr(_DS.Tables(0).Rows(0)("ErrorNumber")), CStr(_DS.Tables(0).Rows(0)("ErrorSeverity")), CStr(_DS.Tables(0).Rows(0)("ErrorState")), CStr(_DS.Tables(0).Rows(0)("ErrorProcedure")), CStr(_DS.Tables(0).Rows(0)("ErrorLine")), CStr(_DS.Tables(0).Rows(0)("ErrorMessage")))
                                        _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteReservationsLocal", CStr(_DS.Tables(0).Rows(0)("ErrorNumber")), CStr(_DS.Tables(0).Rows(0)("ErrorSeverity")), CStr(_DS.Tables(0).Rows(0)("ErrorState")), CStr(_DS.Tables(0).Rows(0)("ErrorProcedure")), CStr(_DS.Tables(0).Rows(0)("ErrorLine")), CStr(_DS.Tables(0).Rows(0)("ErrorMessage"))))
                                    End If
                                End If
                            End If
                        Else
                            Result = False
                            _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteReservationsLocal"))
                        End If
                    Else
                        Result = False
                        _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteReservationsLocal"))
                    End If
                Else
                    Result = False
                    _log.Error(String.Format("An error ocurred on method {0}, ValetDAL. DS variable is nothing", "AddUpdateOrDeleteReservationsLocal"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                ' ErrorID receives the full exception text, including the stack trace, and False
                ' is returned instead of rethrowing.
                ErrorID = ex.ToString
                Result = False
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing

                If _DS IsNot Nothing Then _DS.Dispose()
                _DS = Nothing
            End Try


            Return Result
        End Function

        ''' <summary>
        ''' Runs res.UpdateReservationsWithSync for one reservation ID. True means only that the
        ''' call completed without an exception, because the returned DataSet is never inspected.
        ''' </summary>
        Public Function UpdateReservationsWithSync(ByRef ReservationID As Long, ByRef ErrorID As Integer, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal transaction As SqlTransaction = Nothing) As Boolean
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing

            Try
                If transaction Is Nothing Then
                    ' The square brackets quote only the procedure name; the schema prefix stays
                    ' outside them.
                    _Cmd = New SqlCommand("res.[UpdateReservationsWithSync]")
                Else
                    _Cmd = New SqlCommand("res.[UpdateReservationsWithSync]", conn, transaction)
                End If

                If conn IsNot Nothing Then _Cmd.Connection = conn

                _Cmd.Parameters.Add(New SqlParameter("@ReservationID", SqlDbType.BigInt)).Value = ReservationID
                _Cmd.CommandType = CommandType.StoredProcedure

                _DS = GetDataSetFromCommand(_Cmd)

                ' A Return inside Try still runs the Finally block, so the command and DataSet are
                ' disposed on both the True and the False paths.
                Return True
            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                Return False
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing

                If _DS IsNot Nothing Then _DS.Dispose()
                _DS = Nothing
            End Try
        End Function

        Public Function RetrieveReservation(ByVal MasterReservationID As Long, Optional ByVal conn As SqlConnection = Nothing) As BRAMEVEX_Objects.Reservation
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing
            Dim _Reservation As Reservation = Nothing

            Try
                _Cmd = New SqlCommand("res.RetrieveReservations")
                _Cmd.CommandType = CommandType.StoredProcedure
                ' Only @MasterReservationID is sent, so no other filter of RetrieveReservations
                ' narrows the result.
                _Cmd.Parameters.Add(New SqlParameter("@MasterReservationID", SqlDbType.BigInt)).Value = MasterReservationID
                If conn IsNot Nothing Then _Cmd.Connection = conn

                _DS = GetDataSetFromCommand(_Cmd)

                If _DS IsNot Nothing Then
                    If _DS.Tables.Count > 0 Then
                        If _DS.Tables(0).Rows.Count > 0 Then
                            ' When several rows come back, every row is converted to a Reservation
                            ' and only the first is kept.
                            _Reservation = CommonUtilities.ConnectionHelper.ConvertToList(Of Reservation)(_DS.Tables(0))(0)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The exception is swallowed, so the caller gets Nothing, the same result as when
                ' no row matched.
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                _Reservation = Nothing
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing

                If _DS IsNot Nothing Then _DS.Dispose()
                _DS = Nothing
            End Try

            Return _Reservation
        End Function

        ''' <summary>
        ''' Returns the first reservation whose barcode matches, or Nothing when none matches or the
        ''' call fails.
        ''' </summary>
        Public Function RetrieveReservationByBarcode(ByVal Barcode As String, Optional ByVal conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As BRAMEVEX_Objects.Reservation
            Dim _DS As DataSet = Nothing
            Dim _Cmd As SqlCommand = Nothing
            Dim _Reservation As Reservation = Nothing

            Try
                _Cmd = New SqlCommand("res.RetrieveReservations")
                _Cmd.CommandType = CommandType.StoredProcedure
                ' Declared without a size and sent even when Barcode is empty.
                ' RetrieveReservations, by contrast, skips the barcode filter for an empty string.
                _Cmd.Parameters.Add(New SqlParameter("@Barcode", SqlDbType.NVarChar)).Value = Barcode
                ' Without a caller connection, one is built from ConnectionString (the default one
                ' when it is empty). The command therefore always carries a connection before the fetch.
                If conn Is Nothing Then
                    conn = CommonUtilities.ConnectionHelper.GetConnection(ConnectionString)
                End If


                _Cmd.Connection = conn

                _DS = GetDataSetFromCommand(_Cmd)

                If _DS IsNot Nothing Then
                    If _DS.Tables.Count > 0 Then
                        If _DS.Tables(0).Rows.Count > 0 Then
                            ' As in RetrieveReservation, all returned rows are converted and only
                            ' the first is returned.
                            _Reservation = CommonUtilities.ConnectionHelper.ConvertToList(Of Reservation)(_DS.Tables(0))(0)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The exception is logged and swallowed, so a failed lookup and a missing barcode
                ' both return Nothing.
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                _Reservation = Nothing
            Finally
                If _Cmd IsNot Nothing Then _Cmd.Dispose()
                _Cmd = Nothing

                If _DS IsNot Nothing Then _DS.Dispose()
                _DS = Nothing
            End Try

            Return _Reservation
        End Function

    End Class


End Namespace
