' Reads and writes valet incident reports through stored procedures: each method builds a
' SqlCommand, runs it through the inherited GetDataSetFromCommand helper, and disposes the command
' and DataSet in its Finally block. RetrieveIncidentReports sends only the search filters that
' hold text, plus paging and sorting values, and hands the matching rows back through ByRef
' arguments. RetrieveIncidentReport calls the same procedure with only an ID, maps the first row
' to an IncidentReport and attaches a second result table as its images.
' AddUpdateOrDeleteIncidentReport runs the write procedure inside its own ReadCommitted
' transaction and commits only when the returned status row reports no error and at least one row
' changed. The list and write paths add @PropertyID only when the configured PropertyID is above
' 1.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects.ValetHandler

Namespace ValetHandler
    ''' <summary>
    ''' Data access for IncidentReport records; GetDataSetFromCommand, _log and _PropertyID are not
    ''' declared in this class and are used as inherited members.
    ''' </summary>
    Public Class IncidentReportDAL
        Inherits GenericDALv2(Of IncidentReport)

        ''' <summary>
        ''' Searches incident reports by any combination of the optional string filters and returns
        ''' the matching page in dt and the total in RecordCount. A filter that is Nothing or empty
        ''' is left off the command entirely, so the procedure receives no value for it rather than
        ''' an empty string. Exceptions are logged and rethrown, so the only value this function
        ''' returns is True.
        ''' </summary>
        Public Function RetrieveIncidentReports(ByVal IncidentBeginDate As String,
                                                 ByVal IncidentEndDate As String,
                                                ByVal TicketNumber As String,
                                                ByVal ReportBeginDate As String,
                                                ByVal ReportEndDate As String,
                                                ByVal ClaimsNumber As String,
                                                ByVal ParkedByEmployeeName As String,
                                                ByVal RetrieveByEmployeeName As String,
                                                ByVal CustomerLastName As String,
                                                ByVal CustomerFirstName As String,
                                                ByVal ContactName As String,
                                                ByVal LicensePlate As String,
                                                ByVal PageNumber As Integer,
                                                ByVal PageSize As Integer,
                                                ByVal SortFields As String,
                                                ByVal SortOrder As String,
                                                ByRef RecordCount As Integer,
                                                ByRef dt As DataTable) As Boolean


            Dim DS As DataSet = Nothing
            Dim cmd As SqlCommand = Nothing

            Try
                cmd = New SqlCommand("[val].[RetrieveIncidentReports]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                ' Any table the caller passed in is disposed and cleared first, so a search that
                ' finds no rows returns dt as Nothing rather than as the old table or an empty
                ' one.
                If dt IsNot Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If

                ' Date filters are passed as NVarChar strings exactly as the caller formatted
                ' them; no parsing or validation happens here.
                If String.IsNullOrEmpty(IncidentBeginDate) = False Then
                    Dim _IncidentBeginDate As String = IncidentBeginDate
                    cmd.Parameters.Add("@IncidentBeginDate", SqlDbType.NVarChar).Value = _IncidentBeginDate
                End If
                If String.IsNullOrEmpty(IncidentEndDate) = False Then
                    Dim _IncidentEndDate As String = IncidentEndDate
                    cmd.Parameters.Add("@IncidentEndDate", SqlDbType.NVarChar).Value = _IncidentEndDate
                End If
                If String.IsNullOrEmpty(TicketNumber) = False Then
                    Dim _TicketNumber As String = TicketNumber
                    cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = _TicketNumber
                End If
                If String.IsNullOrEmpty(ReportBeginDate) = False Then
                    Dim _ReportBeginDate As String = ReportBeginDate
                    cmd.Parameters.Add("@ReportBeginDate", SqlDbType.NVarChar).Value = _ReportBeginDate
                End If
                If String.IsNullOrEmpty(ReportEndDate) = False Then
                    Dim _ReportEndDate As String = ReportEndDate
                    cmd.Parameters.Add("@ReportEndDate", SqlDbType.NVarChar).Value = _ReportEndDate
                End If
                If String.IsNullOrEmpty(ClaimsNumber) = False Then
                    Dim _ClaimsNumber As String = ClaimsNumber
                    cmd.Parameters.Add("@ClaimsNumber", SqlDbType.NVarChar).Value = _ClaimsNumber
                End If
                If String.IsNullOrEmpty(ParkedByEmployeeName) = False Then
                    Dim _ParkedByEmployeeName As String = ParkedByEmployeeName
                    cmd.Parameters.Add("@ParkedByEmployeeName", SqlDbType.NVarChar).Value = _ParkedByEmployeeName
                End If
                If String.IsNullOrEmpty(RetrieveByEmployeeName) = False Then
                    Dim _RetrieveByEmployeeName As String = RetrieveByEmployeeName
                    cmd.Parameters.Add("@RetrieveByEmployeeName", SqlDbType.NVarChar).Value = _RetrieveByEmployeeName
                End If
                If String.IsNullOrEmpty(CustomerLastName) = False Then
                    Dim _CustomerLastName As String = CustomerLastName
                    cmd.Parameters.Add("@CustomerLastName", SqlDbType.NVarChar).Value = _CustomerLastName
                End If
                If String.IsNullOrEmpty(CustomerFirstName) = False Then
                    Dim _CustomerFirstName As String = CustomerFirstName
                    cmd.Parameters.Add("@CustomerFirstName", SqlDbType.NVarChar).Value = _CustomerFirstName
                End If
                If String.IsNullOrEmpty(ContactName) = False Then
                    Dim _ContactName As String = ContactName
                    cmd.Parameters.Add("@ContactName", SqlDbType.NVarChar).Value = _ContactName
                End If
                If String.IsNullOrEmpty(LicensePlate) = False Then
                    Dim _LicensePlate As String = LicensePlate
                    cmd.Parameters.Add("@LicensePlate", SqlDbType.NVarChar).Value = _LicensePlate
                End If
                ' The page number is always sent, but a PageSize of -1 leaves @intPageSize off the
                ' command, so the caller can ask without a page size.
                cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
                If PageSize <> -1 Then
                    cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
                End If
                ' The total count is requested only for the first page. Example: PageNumber 1
                ' sends @blnGetRecordCount = 1, while PageNumber 3 sends 0, so callers paging
                ' forward keep the count they got from page 1.
                If PageNumber = 1 Then
                    cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
                Else
                    cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
                End If

                ' The sort column list is added only when it has text.
                If String.IsNullOrEmpty(SortFields) = False Then
                    cmd.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
                End If
                If String.IsNullOrEmpty(SortFields) = False Then
                    cmd.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
                End If

                ' Output parameter for the total row count; its value is read back after the
                ' command has run.
                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' PropertyID is reread from configuration on every call and defaults to "1";
                ' Integer.Parse throws on a non-numeric value, which is logged and rethrown.
                ' Example: a configured value of 3 adds @PropertyID = 3, while 1 or 0 adds
                ' nothing.
                _PropertyID = Integer.Parse(ConfigHandler.GetConfigValue("PropertyID", "1"))
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                DS = GetDataSetFromCommand(cmd)

                If Not (DS Is Nothing) Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' Copy detaches the rows from DS, which is disposed in the Finally
                            ' block; only the first result table is returned, and only when it has
                            ' at least one row.
                            dt = DS.Tables(0).Copy()
                        End If

                    End If
                End If
                ' RecordCount is assigned only when the output holds a non-null value; when it is
                ' DBNull, the value the caller passed in is left unchanged.
                If cmd.Parameters.Contains("@pRecordCount") Then
                    If IsDBNull(cmd.Parameters("@pRecordCount").Value) = False Then
                        RecordCount = cmd.Parameters("@pRecordCount").Value
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveIncidentReports"), ex)

                ' Rethrowing after logging keeps the original exception and stack trace for the
                ' caller.
                Throw
            Finally
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                GC.Collect()
            End Try
            ' Reached only when no exception occurred, so True does not mean any rows were found;
            ' callers check dt for Nothing.
            Return True
        End Function

        Public Function RetrieveIncidentReport(ByVal IncidentReportID As Long) As IncidentReport
            Dim ret As IncidentReport
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Const IncidentReportParamName As String = "@IncidentReportID"

            Try
                cmd = New SqlCommand("val.RetrieveIncidentReports")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter(IncidentReportParamName, SqlDbType.Int)).Value = IncidentReportID
                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                DS = GetDataSetFromCommand(cmd)

                If DS IsNot Nothing AndAlso DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' ConvertToList maps the first result table and only its first item is
                        ' kept; any further rows for the same ID are dropped.
                        ret = ConnectionHelper.ConvertToList(Of IncidentReport)(DS.Tables(0))(0)
                        ' A second result set, when present, is copied onto Images so it outlives
                        ' the DataSet disposed in Finally; otherwise Images keeps whatever the
                        ' mapping gave it.
                        If (DS.Tables.Count > 1) Then
                            ret.Images = DS.Tables(1).Copy()
                        End If
                    Else
                        ret = Nothing
                    End If
                Else
                    ret = Nothing
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveIncidentReport"), ex)
                ret = Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If Not (DS Is Nothing) Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try

            Return ret
        End Function

        Public Function AddUpdateOrDeleteIncidentReport(ByVal IncidentReport As IncidentReport,
                                                        ByVal Action As Enums.Actions, ByVal UserName As String, ByRef ErrorID As Integer,
                                                        Optional ByVal Start As String = "", Optional ByVal [End] As String = "") As Boolean

            Dim blnResult As Boolean
            Dim ErrorNumber As Integer
            Dim SqlCmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Dim sqlConnection1 As New SqlConnection()
            Dim Transaccion As SqlTransaction = Nothing
            Dim _Drivers As New DriversDAL()
            Dim _VehicleRequest As New VehicleRequestsDAL
            Dim authenticatedUserInfo As New AuthenticatedUserInformation()

            Try

                ' A dedicated connection is opened so the command can run under an explicit
                ' ReadCommitted transaction that this method alone commits.
                sqlConnection1 = ConnectionHelper.GetConnection(ConnectionHelper.DefaultConnectionString)
                sqlConnection1.Open()
                Transaccion = sqlConnection1.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)

                ' The command is bound to both the connection and the transaction; SqlClient
                ' requires a command on a connection with a pending local transaction to carry
                ' that transaction.
                SqlCmd = New SqlCommand("val.AddUpdateOrDeleteIncidentReport", sqlConnection1, Transaccion)
                ' The ID is sent for every action; on Add the generated key comes back separately
                ' through @Identity.
                SqlCmd.Parameters.Add(New SqlParameter("@IncidentReportID", SqlDbType.Int)).Value = IncidentReport.IncidentReportID


                ' Delete sends only the ID, action, user name, output parameters and optional
                ' PropertyID; every other action also sends all the report fields below.
                If Action <> Enums.Actions.Delete Then

                    ' An unset date is sent as DBNull instead of a default DateTime value; a set
                    ' date is sent as a yyyy-MM-dd string.
                    If Not DBHelper.IsEmptyDotNetDateTime(IncidentReport.IncidentDate) Then
                        SqlCmd.Parameters.Add("@IncidentDate", SqlDbType.NVarChar).Value = IncidentReport.IncidentDate.ToString("yyyy-MM-dd")
                    Else
                        SqlCmd.Parameters.Add("@IncidentDate", SqlDbType.NVarChar).Value = DBNull.Value
                    End If

                    SqlCmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = DBHelper.CheckSqlBigInt(IncidentReport.ParkingTransID)

                    If Not DBHelper.IsEmptyDotNetDateTime(IncidentReport.ReportDateTime) Then
                        ' ReportDateTime is formatted with the invariant culture to 24-hour
                        ' minutes, so a report made at 2:05 PM sends a time part of 14:05 and any
                        ' seconds are dropped.
                        SqlCmd.Parameters.Add("@ReportDateTime", SqlDbType.NVarChar).Value = IncidentReport.ReportDateTime.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        SqlCmd.Parameters.Add("@ReportDateTime", SqlDbType.NVarChar).Value = DBNull.Value
                    End If

                    ' Text fields pass through DBHelper.CheckSqlString before being sent, while
                    ' the Answer flags are sent directly as Bit values.
                    SqlCmd.Parameters.Add("@ClaimsNumber", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.ClaimsNumber)
                    SqlCmd.Parameters.Add("@ParkedByEmployeeName", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.ParkedByEmployeeName)
                    SqlCmd.Parameters.Add("@RetrieveByEmployeeName", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.RetrieveByEmployeeName)
                    SqlCmd.Parameters.Add("@CustomerLastName", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.CustomerLastName)
                    SqlCmd.Parameters.Add("@CustomerFirstName", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.CustomerFirstName)
                    SqlCmd.Parameters.Add("@CustomerAddress", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.CustomerAddress)
                    SqlCmd.Parameters.Add("@ContactName", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.ContactName)
                    SqlCmd.Parameters.Add("@TelephoneNumber", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.TelephoneNumber)
                    SqlCmd.Parameters.Add("@EmailAddress", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.EmailAddress)
                    SqlCmd.Parameters.Add("@Question1", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question1)
                    SqlCmd.Parameters.Add("@Answer1", SqlDbType.Bit).Value = IncidentReport.Answer1
                    SqlCmd.Parameters.Add("@Question2", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question2)
                    SqlCmd.Parameters.Add("@Answer2", SqlDbType.Bit).Value = IncidentReport.Answer2
                    SqlCmd.Parameters.Add("@Question3", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question3)
                    SqlCmd.Parameters.Add("@Answer3", SqlDbType.Bit).Value = IncidentReport.Answer3
                    SqlCmd.Parameters.Add("@Question4", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question4)
                    SqlCmd.Parameters.Add("@Answer4", SqlDbType.Bit).Value = IncidentReport.Answer4
                    SqlCmd.Parameters.Add("@Question5", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question5)
                    SqlCmd.Parameters.Add("@Answer5", SqlDbType.Bit).Value = IncidentReport.Answer5
                    SqlCmd.Parameters.Add("@Question6", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question6)
                    SqlCmd.Parameters.Add("@Answer6", SqlDbType.Bit).Value = IncidentReport.Answer6
                    SqlCmd.Parameters.Add("@Question7", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question7)
                    SqlCmd.Parameters.Add("@Answer7", SqlDbType.Bit).Value = IncidentReport.Answer7
                    SqlCmd.Parameters.Add("@Question8", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question8)
                    SqlCmd.Parameters.Add("@Answer8", SqlDbType.Bit).Value = IncidentReport.Answer8
                    SqlCmd.Parameters.Add("@Question9", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question9)
                    SqlCmd.Parameters.Add("@Answer9", SqlDbType.Bit).Value = IncidentReport.Answer9
                    SqlCmd.Parameters.Add("@Question10", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.Question10)
                    SqlCmd.Parameters.Add("@Answer10", SqlDbType.Bit).Value = IncidentReport.Answer10
                    SqlCmd.Parameters.Add("@TypeClaimID", SqlDbType.Int).Value = DBHelper.CheckSqlInt(IncidentReport.TypeClaimID)
                    SqlCmd.Parameters.Add("@LocationID", SqlDbType.Int).Value = DBHelper.CheckSqlInt(IncidentReport.LocationID)

                    SqlCmd.Parameters.Add("@TimeOfIncident", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.TimeOfIncident)
                    SqlCmd.Parameters.Add("@ValetTeamMembersInvolved", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.ValetTeamMembersInvolved)
                    SqlCmd.Parameters.Add("@WhatHappenedCustomerVersion", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.WhatHappenedCustomerVersion)
                    SqlCmd.Parameters.Add("@WhatHappenedValetVersion", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.WhatHappenedValetVersion)
                    SqlCmd.Parameters.Add("@FollowUpResolution", SqlDbType.NVarChar).Value = DBHelper.CheckSqlString(IncidentReport.FollowUpResolution)

                    ' Images goes as a table-valued parameter, so it must hold rows whose columns
                    ' match the table type the procedure declares; a report loaded by
                    ' RetrieveIncidentReport carries the copied second result table here.
                    SqlCmd.Parameters.Add(New SqlParameter("@Images", SqlDbType.Structured)).Value = IncidentReport.Images
                End If
                ' The procedure receives the enum's integer value as @Action.
                SqlCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                SqlCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                SqlCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                SqlCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                ' Same PropertyID rule as the list search: the value is sent only when the
                ' configured number is above 1.
                _PropertyID = Integer.Parse(ConfigHandler.GetConfigValue("PropertyID", "1"))
                If _PropertyID > 1 Then
                    SqlCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                SqlCmd.CommandType = CommandType.StoredProcedure
                DS = GetDataSetFromCommand(SqlCmd)
                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first result table is a status row; its
                            ' ErrorNumber column decides the path, and 0 means the procedure
                            ' reported no error.
                            ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If SqlCmd.Parameters.Contains("@RowCount") Then
                                    ' CInt on a DBNull output throws InvalidCastException, which
                                    ' reaches the Catch block before any commit.
                                    If CInt(SqlCmd.Parameters("@RowCount").Value) > 0 Then
                                        blnResult = True
                                        ' Commit happens only on this path; every other outcome
                                        ' leaves the transaction uncommitted.
                                        Transaccion.Commit()
                                        If Action = Enums.Actions.Add Then
                                            If SqlCmd.Parameters.Contains("@Identity") Then
                                                ' The identity is read after the commit and only for
                                                ' Add, so Update and Delete leave the ID on the
                                                ' object untouched.
                                                IncidentReport.IncidentReportID = CInt(SqlCmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        blnResult = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                blnResult = False
                                _log.Info("Registration IncidentReport Falied")
                                ' Error 100 is handed back through ErrorID without detailed
                                ' logging; any other error number has its severity, state,
                                ' procedure, line and message logged instead.
                                If ErrorNumber = 100 Then
                                    ErrorID = ErrorNumber
                                Else
                                    If DS.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, IncidentReportDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                                "AddUpdateOrDeleteIncidentReport", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                    End If
                                End If
                            End If
                        Else
                            ' A status row is required; a first table with no rows counts as
                            ' failure, and nothing is committed.
                            blnResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, IncidentReportDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                "AddUpdateOrDeleteIncidentReport"))
                        End If
                    Else
                        blnResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, IncidentReportDAL. DS.Tables = 0, expecting > 0 ",
                            "AddUpdateOrDeleteIncidentReport"))
                    End If
                Else
                    blnResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, IncidentReportDAL. DS variable is nothing",
                                                "AddUpdateOrDeleteIncidentReport"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, IncidentReportDAL.", "AddUpdateOrDeleteIncidentReport"), ex)
                blnResult = False
                Throw
            Finally
                If SqlCmd IsNot Nothing Then SqlCmd.Dispose()
                SqlCmd = Nothing
                ' The transaction is disposed before the connection closes, and disposing a
                ' transaction that was never committed rolls back the procedure's work.
                If Transaccion IsNot Nothing Then
                    Transaccion.Dispose()
                    Transaccion = Nothing
                End If
                If sqlConnection1 IsNot Nothing Then
                    sqlConnection1.Close()
                    sqlConnection1.Dispose()
                End If

                _Drivers = Nothing
                _VehicleRequest = Nothing
                authenticatedUserInfo = Nothing

                If (sqlConnection1 IsNot Nothing) Then
                    If (sqlConnection1.State <> ConnectionState.Open) Then
                        sqlConnection1.Close()
                    End If

                End If
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
            ' False covers every failure handled above; unexpected exceptions are rethrown instead
            ' of producing a return value.
            Return blnResult
        End Function

    End Class
End Namespace
