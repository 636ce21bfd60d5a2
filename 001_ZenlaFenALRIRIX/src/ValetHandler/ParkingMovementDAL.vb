Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports CommonUtilities.DBHelper
Imports System.Data.SqlClient

Namespace ValetHandler
''' <summary>
''' Reads and records car moves and field-change logs for parking transactions.
''' </summary>
Public Class ParkingMovementDAL
    Inherits GenericDALv2(Of ParkingMovement)
    ''' <summary>
    ''' Returns Nothing on any error instead of throwing. Callers must tell that apart from an empty
    ''' list.
    ''' </summary>
    Public Function RetrievParkingMovementsByTicketNumber(ByVal TicketNumber As String) As List(Of ParkingMovement)
        ' cmd starts as Nothing outside the Try so the Finally block can tell whether a command
        ' was ever created before disposing it.
        Dim cmd As SqlCommand = Nothing

        Try
            ' Both lookups call this same stored procedure. This one supplies @TicketNumber, and
            ' the ParkingTransID lookup supplies @ParkingTransID instead.
            cmd = New SqlCommand("val.[RetrieveParkingMovements]")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
            ' As elsewhere, @PropertyID is sent only for a configured PropertyID above 1. The
            ' default "1" omits it.
            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' The command goes to the inherited GetListFromCommand. Returning from inside the Try
            ' still runs the Finally block, so the command is disposed after the list is built.
            Return GetListFromCommand(cmd)
        Catch ex As Exception
            ' The exception is logged and swallowed here, so a caller never sees it. Nothing comes
            ' back instead, which a caller can tell apart from an empty list.
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrievParkingMovements"), ex)
            Return Nothing
        Finally
            ' If the SqlCommand constructor threw, cmd is still Nothing, and this check stops a
            ' second exception from being raised inside Finally.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Like the ticket lookup, this logs errors and returns Nothing. No PropertyID is sent.
    ''' </summary>
    Public Function RetrievParkingMovementsByParkingTransID(ByVal ParkingTransID As Integer) As List(Of ParkingMovement)
        Dim cmd As SqlCommand = Nothing

        Try
            ' Only @ParkingTransID is added here, so the procedure receives neither a ticket
            ' number nor a property filter.
            cmd = New SqlCommand("val.[RetrieveParkingMovements]")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.NVarChar)).Value = ParkingTransID

            Return GetListFromCommand(cmd)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrievParkingMovementsByParkingTransID"), ex)
            ' This path matches the ticket lookup: the error is logged, then Nothing is returned
            ' rather than an exception.
            Return Nothing
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
    End Function
    Public Function AddParkingMovement(ByVal Movement As ParkingMovement, ByVal UserName As String) As Boolean
        ' success starts as False, so every branch below that does not set it to True reports
        ' failure.
        Dim success As Boolean
        Dim cmd As SqlCommand = Nothing
        ' ds is declared outside the Try, like cmd, so Finally can dispose whatever dataset the
        ' helper returned.
        Dim ds As DataSet = Nothing
        Try
            cmd = New SqlCommand("val.AddParkingMovement")
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = Movement.ParkingTransID
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkedSpace", SqlDbType.NVarChar)).Value = Movement.ParkedSpace
            ' ParkedBy_EmployeeID is optional. CheckSqlInt converts it. AreaID and the other
            ' values are sent as they are.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkedBy_EmployeeID", SqlDbType.Int)).Value = CheckSqlInt(Movement.ParkedBy_EmployeeID)
            cmd.Parameters.Add(New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)).Value = Movement.AreaID
            cmd.Parameters.Add(New SqlClient.SqlParameter("@Reason", SqlDbType.NVarChar)).Value = Movement.Reason
            ' @RowCount and @Identity are output parameters the procedure fills in. Only @RowCount
            ' is read afterwards, and @Identity is never read in this method.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            cmd.CommandType = CommandType.StoredProcedure
            ' The @RowCount check below reads the output value from cmd, so it relies on that
            ' value being on cmd once this call returns.
            ds = GetDataSetFromCommand(cmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    ' Each nesting level guards one shape of the result: a dataset, then at least
                    ' one table, then at least one row. Each missing level gets its own error
                    ' message below.
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Same outcome contract as AddGarageEntryExit. The first row of the first
                        ' table holds ErrorNumber and the details logged on failure.
                        Dim errorN As Integer = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                        ' Example: ErrorNumber 0 with @RowCount 1 gives True. ErrorNumber 0 with
                        ' @RowCount 0 gives False and a warning. Any nonzero ErrorNumber gives
                        ' False and logs every error column from the row.
                        If errorN = 0 Then

                            ' @RowCount was added to the collection above, so this check passes
                            ' every time in this method.
                            If cmd.Parameters.Contains("@RowCount") Then
                                ' If the procedure leaves @RowCount unset, its value is DBNull.
                                ' The conversion then throws, and the Catch below logs the
                                ' exception and rethrows it.
                                If CType(cmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                    success = True
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            success = False
                            ' Each error column is converted with CStr. A DBNull in any of them
                            ' would throw inside this call and reach the Catch block instead of
                            ' returning False.
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddParkingMovement",
                                                     CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                        End If
                    Else
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                 "AddParkingMovement"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. DS.Tables = 0, expecting > 0 ",
                                             "AddParkingMovement"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. DS variable is nothing",
                                         "AddParkingMovement"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL.",
                                     "AddParkingMovement"), ex)
            success = False
            ' Throw with no argument rethrows the original exception with its stack intact.
            ' Callers must handle exceptions as well as a False result, unlike the two lookup
            ' methods.
            Throw
        Finally
            ' Finally runs on success, on a False result and on a rethrown exception alike, so the
            ' command and the dataset are released on every path.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
        ' success is only reached here when no exception was thrown. Otherwise the rethrow in
        ' Catch leaves the method before this line.
        Return success
    End Function
    Public Function AddParkingLog(ByVal ParkingLog As ParkingLog, ByVal UserName As String, Optional ByVal ConnectionString As String = "") As Boolean
        Dim success As Boolean
        Dim cmd As SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            cmd = New SqlCommand("val.AddParkingLog")
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingLog.ParkingTransID
            cmd.Parameters.Add(New SqlClient.SqlParameter("@FieldChanged", SqlDbType.NVarChar)).Value = ParkingLog.FieldChanged
            ' OldValue and NewValue are sent as integers, so only numeric field values are logged.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@OldValue", SqlDbType.Int)).Value = ParkingLog.OldValue
            cmd.Parameters.Add(New SqlClient.SqlParameter("@NewValue", SqlDbType.Int)).Value = ParkingLog.NewValue
            cmd.Parameters.Add(New SqlClient.SqlParameter("@Reason", SqlDbType.NVarChar)).Value = ParkingLog.Reason
            cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            ' @RowCount is the only output parameter here. Unlike AddParkingMovement, no identity
            ' value is requested.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.CommandType = CommandType.StoredProcedure

            ' A supplied connection string goes to the helper overload instead of being set on the
            ' command.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                ' With a non-empty ConnectionString, the overload that takes it is used. An empty
                ' string or Nothing falls through to the default helper call.
                ds = GetDataSetFromCommand(cmd, ConnectionString)
            Else
                ds = GetDataSetFromCommand(cmd)
            End If
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The result row has the same shape as in AddParkingMovement, with
                        ' ErrorNumber and the other error columns in the first row of the first
                        ' table.
                        Dim errorN As Integer = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                        If errorN = 0 Then

                            ' Success is set only inside this check. If @RowCount is absent,
                            ' success keeps its default of False.
                            If cmd.Parameters.Contains("@RowCount") Then
                                If CType(cmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                    success = True
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            success = False
                            ' A nonzero ErrorNumber is not thrown. It is logged with the severity,
                            ' state, procedure, line and message columns, and the method returns
                            ' False.
                            _log.Error(String.Format("An error ocurred on method {0}, ParkingMovementDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddParkingLog",
                                                     CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                        End If
                    Else
                        success = False
                        ' Each of these guard branches logs a distinct message, so the log shows
                        ' whether the dataset, its tables or its rows were missing.
                        _log.Error(String.Format("An error ocurred on method {0}, ParkingMovementDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                 "AddParkingLog"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingMovementDAL. DS.Tables = 0, expecting > 0 ",
                                             "AddParkingLog"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, ParkingMovementDAL. DS variable is nothing",
                                         "AddParkingLog"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingMovementDAL.",
                                     "AddParkingLog"), ex)
            success = False
            ' As in AddParkingMovement, the exception is logged and then rethrown, so setting
            ' success just before it does not change what the caller receives.
            Throw
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            ' The dataset is disposed here because the method takes only the error values and
            ' @RowCount from it and returns nothing built from its tables.
            If Not ds Is Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
        ' Returns True only when the procedure reported no error and a positive @RowCount. Every
        ' other path that reaches here returns False.
        Return success
    End Function
End Class
End Namespace
