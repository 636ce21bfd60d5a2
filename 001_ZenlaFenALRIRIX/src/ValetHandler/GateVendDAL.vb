Namespace ValetHandler

    Public Class GateVendDAL
        Inherits CommonUtilities.GenericDALv2(Of BRAMEVEX_Objects.GateVend)

        Public Function AddGateVend(ByVal GEE As BRAMEVEX_Objects.GateVend) As Boolean

            ' The locals start as Nothing in VB, so the Nothing checks in Finally still work if
            ' the failure happens before either one is assigned.
            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet
            Dim errorNumber As Integer

            Try
                ' AddGateVend returns True only when three things hold: the procedure returns a
                ' first row, that row has ErrorNumber 0, and the @RowCount output is above zero.
                ' Every other result returns False and is logged. An exception is logged and
                ' rethrown, so the caller gets the exception instead of False.
                cmd = New SqlClient.SqlCommand("val.AddGateVend")
                cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", SqlDbType.Int)).Value = GEE.EmployeeID
                cmd.Parameters.Add(New SqlClient.SqlParameter("@DeviceID", SqlDbType.Int)).Value = CommonUtilities.DBHelper.CheckSqlInt(GEE.DeviceID)
                ' ReasonID and TypeID go through the string helper but are bound to Int
                ' parameters. Their text must convert to an integer when the command runs.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GateVendReasonID", SqlDbType.Int)).Value = CommonUtilities.DBHelper.CheckSqlString(CStr(GEE.ReasonID))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GateVendTypeID", SqlDbType.Int)).Value = CommonUtilities.DBHelper.CheckSqlString(CStr(GEE.TypeID))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = CommonUtilities.DBHelper.CheckSqlBigInt(GEE.ParkingTransID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@IsGateOpen", SqlDbType.Bit)).Value = GEE.IsGateOpen
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ContractParkerID", SqlDbType.BigInt)).Value = CommonUtilities.DBHelper.CheckSqlBigInt(GEE.ContractParkerID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@CustomerName", SqlDbType.NVarChar)).Value = GEE.CustomerName
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Credentials", SqlDbType.NVarChar)).Value = GEE.Credentials

                cmd.CommandType = CommandType.StoredProcedure

                ' PropertyID is read from configuration on every call and defaults to "1". A value
                ' of 3 adds @PropertyID = 3. A value of 1, or a missing key, leaves the parameter
                ' off the call.
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                ' Multisite integration
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                ' The procedure runs here. The returned rows carry the error details, and the
                ' output parameters are filled on cmd.
                ds = MyBase.GetDataSetFromCommand(cmd)

                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Outcome is read from the first row's ErrorNumber column. Non-zero
                            ' values are logged with the procedure's error details and return
                            ' False.
                            errorNumber = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                            If errorNumber = 0 Then
                                ' This check always passes, because @RowCount is added
                                ' unconditionally above. If it ever failed, the function would
                                ' return VB's default False without logging.
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Example: a @RowCount of 1 returns True, and 0 returns False
                                    ' with a warning. If the value is DBNull, CInt throws. The
                                    ' Catch block then logs the exception and rethrows it.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        AddGateVend = True
                                    Else
                                        AddGateVend = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddGateVend = False
                                ' Every Error* column is read from the same first row as
                                ' ErrorNumber and formatted into one log line.
                                _log.Error(String.Format("An error ocurred on method {0}, GateVendDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddGarageEntryExit", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            ' A result table with no rows means the procedure gave no outcome row.
                            ' This counts as failure, even if the procedure inserted data.
                            AddGateVend = False
                            _log.Error(String.Format("An error ocurred on method {0}, AddGateVend. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddGateVend"))
                        End If
                    Else
                        ' No tables in the data set is treated the same way: logged, with False
                        ' returned.
                        AddGateVend = False
                        _log.Error(String.Format("An error ocurred on method {0}, AddGateVend. DS.Tables = 0, expecting > 0 ", "AddGateVend"))
                    End If
                Else
                    AddGateVend = False
                    _log.Error(String.Format("An error ocurred on method {0}, AddGateVend. DS variable is nothing", "AddGateVend"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, AddGateVend.", "AddGateVend"), ex)
                AddGateVend = False
                ' Throw keeps the original stack trace. The False assigned just before is not seen
                ' by the caller.
                Throw
            Finally
                ' The command and the data set are disposed whether the call succeeds, returns
                ' False or throws.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Pages garage entry and exit records into dt. It returns True whenever no exception is
        ''' thrown. Failures are logged and rethrown. dt is Nothing when there are no rows.
        ''' </summary>
        Public Function RetrieveGarageEntryExit(ByVal EmployeeName As String, ByVal EmployeeNumber As String, ByVal InOut As String, ByVal BeginDate As String, ByVal EndDate As String, ByVal PageNumber As Integer, ByVal PageSize As Integer, ByVal SortFields As String, ByVal SortOrder As String, ByRef RecordCount As Integer, ByRef dt As DataTable) As Boolean
            Dim ds As DataSet
            Dim cmd As SqlClient.SqlCommand
            Try
                ' The procedure name is bracketed, unlike the other val procedures in this class.
                ' Either form resolves to the same schema-qualified name.
                cmd = New SqlClient.SqlCommand("val.[RetrieveGarageEntryExit]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' Any table the caller passed in is disposed before the query runs. The caller
                ' must not keep using it.
                If Not dt Is Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If

                ' A filter that is Nothing or empty is left out of the call, not sent as an empty
                ' string. The dates travel as text, so the procedure must parse them.
                If Not String.IsNullOrEmpty(EmployeeName) Then cmd.Parameters.Add("@EmployeeName", SqlDbType.NVarChar).Value = EmployeeName
                If Not String.IsNullOrEmpty(EmployeeNumber) Then cmd.Parameters.Add("@EmployeeNumber", SqlDbType.NVarChar).Value = EmployeeNumber
                If Not String.IsNullOrEmpty(InOut) Then cmd.Parameters.Add("@InOut", SqlDbType.NVarChar).Value = InOut
                If Not String.IsNullOrEmpty(BeginDate) Then cmd.Parameters.Add("@BeginDate", SqlDbType.NVarChar).Value = BeginDate
                If Not String.IsNullOrEmpty(EndDate) Then cmd.Parameters.Add("@EndDate", SqlDbType.NVarChar).Value = EndDate

                ' The page number is always sent, and it also decides below whether a total count
                ' is requested.
                cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
                ' A PageSize of -1 omits @intPageSize.
                If PageSize <> -1 Then cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
                ' The total count is requested only for page 1. On later pages, or when the output
                ' is DBNull, RecordCount keeps the value the caller passed in.
                If PageNumber = 1 Then
                    cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
                Else
                    cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
                End If

                If Not String.IsNullOrEmpty(SortFields) Then cmd.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
                ' SortOrder is sent only together with SortFields. An order without fields is
                ' dropped.
                If Not String.IsNullOrEmpty(SortFields) Then cmd.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
                cmd.Parameters.Add(New SqlClient.SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' Multisite integration
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                ' The PropertyID is handled the same way as in AddGateVend: the parameter is added
                ' only when the configured value is greater than 1.
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                ds = MyBase.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' When the query returns no rows, dt stays Nothing because of the earlier
                        ' reset. It does not become an empty table.
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The table is copied because the data set is disposed in Finally.
                            dt = ds.Tables(0).Copy
                        End If
                    End If
                End If
                If cmd.Parameters.Contains("@pRecordCount") Then
                    ' For example, if the caller passes RecordCount 250 on page 2 and the output
                    ' is DBNull, RecordCount stays 250.
                    If Not IsDBNull(cmd.Parameters("@pRecordCount").Value) Then
                        RecordCount = CInt(cmd.Parameters("@pRecordCount").Value)
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveGarageEntryExit"), ex)
                Throw
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                ' A full garbage collection runs on every call, after success or failure.
                GC.Collect()
            End Try
            ' This line is reached only when no exception was thrown, so the True return carries
            ' no information about row counts.
            Return True
        End Function

        Public Function IsEmployeeInGarage(ByVal EmployeeID As Integer) As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            ' The function-name variable is preset to False. It is overwritten only after a
            ' successful scalar conversion.
            IsEmployeeInGarage = False
            Try
                cmd = New SqlClient.SqlCommand("val.IsEmployeeInGarage")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' The (name, value) constructor infers the SQL type from the Integer argument, so
                ' @EmployeeID is sent as Int.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", EmployeeID))
                ' Whatever scalar the procedure returns is converted with CBool. Errors are logged
                ' and rethrown rather than reported as False.
                IsEmployeeInGarage = CBool(MyBase.GetValueFromCommand(cmd))
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsEmployeeInGarage"), ex)
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
            ' The function returns the value assigned from CBool. Failure paths never reach this
            ' line, because they rethrow.
            Return IsEmployeeInGarage
        End Function
        Public Function RetrieveGateVendTypes(Optional ByVal ConnectionString As String = "") As List(Of BRAMEVEX_Objects.GateVendType)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' This procedure is in the prk schema, unlike the val procedures used elsewhere in
                ' this class.
                cmd = New SqlClient.SqlCommand("[prk].[RetrieveGateVendTypes]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' When a connection string is given, the command gets its own new connection.
                ' Otherwise no connection is set here.
                If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlClient.SqlConnection(ConnectionString)
                ' GetListFromCommand runs the procedure and maps its result rows into GateVendType
                ' objects.
                RetrieveGateVendTypes = MyBase.GetListFromCommand(Of BRAMEVEX_Objects.GateVendType)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, GateVendDal.", "RetrieveGateVendTypes"), ex)
                ' Failure returns Nothing, not an empty list, so callers must check for Nothing.
                RetrieveGateVendTypes = Nothing
            Finally
                ' Only the command is disposed here.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the first row as a GateVend. No rows or any exception give Nothing, and the
        ''' exception is logged, not thrown.
        ''' </summary>
        Public Function RetrieveLastContractParkerGateVend(ByVal ContractParkerID As Integer, Optional ByVal ConnectionString As String = "") As BRAMEVEX_Objects.GateVend
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet
            Dim obj As BRAMEVEX_Objects.GateVend = Nothing
            Try
                ' This method never rethrows, unlike AddGateVend and RetrieveGarageEntryExit.
                ' Callers cannot tell "no gate vend found" apart from "the query failed".
                cmd = New SqlClient.SqlCommand("val.RetrieveLastContractParkerGateVend")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ContractParkerID", ContractParkerID))

                ' Here the connection string goes to the base helper's overload instead of being
                ' set on cmd.Connection, as RetrieveGateVendTypes does.
                ds = MyBase.GetDataSetFromCommand(cmd, ConnectionString)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The whole first table is converted to a list, and only element 0 is
                            ' kept. If the procedure returns three rows, the result is the
                            ' GateVend for the first row in the procedure's order, and the others
                            ' are ignored.
                            obj = CommonUtilities.ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.GateVend)(ds.Tables(0))(0)
                        Else
                            obj = Nothing
                        End If
                    Else
                        obj = Nothing
                    End If
                Else
                    obj = Nothing
                End If
            Catch ex As Exception
                ' GetCurrentMethod supplies this method's own name for the log text, where the
                ' other methods pass a literal name.
                _log.Error(String.Format("An error ocurred on method {0}, GateVendDal.", System.Reflection.MethodBase.GetCurrentMethod.Name), ex)
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                ' ds has no initializer, but VB makes it Nothing. If the command fails before the
                ' data set is assigned, this check skips disposal.
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            ' obj is Nothing on every path except a non-empty first table, including after a
            ' logged exception.
            Return obj
        End Function


    End Class
End Namespace
