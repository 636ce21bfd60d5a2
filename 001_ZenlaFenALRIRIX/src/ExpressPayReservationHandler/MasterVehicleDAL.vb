' Wraps SQL Server stored procedures in the val schema that write and read vehicle records and
' vehicle-driver links, using ADO.NET commands. Each write method loads the caller's values into
' parameters and runs the command through GetDataSetFromCommand. It then reads ErrorNumber from
' the first row of the first result table, checks the @RowCount output parameter, and, for Action
' 1, copies the @Identity output back to the caller. Each read method turns the first result table
' into a typed list with ConnectionHelper.ConvertToList, or returns Nothing when no rows come
' back. The optional Connection and transaction arguments let a caller run a write inside its own
' open transaction. Every method logs and rethrows exceptions and disposes its command and DataSet
' in a Finally block.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Namespace ExpressPayReservationHandler
    ''' <summary>
    ''' Holds no fields of its own; each method builds, runs and disposes its own SqlCommand, so no
    ''' state carries over from one call to the next.
    ''' </summary>
    Public Class MasterVehicleDAL
        Inherits GenericDALv2(Of Driver)

        Public Function AddUpdateOrDeleteVehicle(ByRef Vehicle As Vehicle, _
                                                 ByVal Action As Integer, _
                                                 ByVal UserName As String, _
                                                 Optional ByRef errorNumber As Integer = 0, _
                                                 Optional ByRef errorMessage As String = "", _
                                                 Optional ByVal Connection As SqlClient.SqlConnection = Nothing, _
                                                 Optional ByVal transaction As SqlClient.SqlTransaction = Nothing, _
                                                 Optional ByVal LotID As String = "") As Boolean
            ' An uninitialized Boolean in VB is False, so every path that never reaches the
            ' success branch returns False.
            Dim ck As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try

                ' Connection and transaction are attached as given, even when both are Nothing. In
                ' this method the command's connection depends entirely on the caller.
                cmd = New SqlClient.SqlCommand("val.AddUpdateOrDeleteVehicles", Connection, transaction)

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlClient.SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(Vehicle.MasterVehicleID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@License", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.License)
                ' Gets the same raw License value as @License; this method does no normalization
                ' before sending it.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LicenseNormalized", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.License)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LicenseStateAbbrev", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.LicenseStateAbbrev)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@VIN", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.VIN)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@MakeID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.MakeID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ModelID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.ModelID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ColorID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.ColorID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.Notes)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@NewModelDesc", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.NewModelDesc)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@NewMakeDesc", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.NewMakeDesc)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@NewColorDesc", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.NewColorDesc)
                ' Unlike the fields around it, IsRental is assigned directly rather than through a
                ' DBHelper.CheckSql* call.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@IsRental", SqlDbType.Bit)).Value = Vehicle.IsRental
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Output only: the procedure fills @RowCount, and it is read after the command has
                ' run to decide success.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' Output only, sized 36 characters; it is read back only when Action is 1.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.NVarChar, 36)).Direction = ParameterDirection.Output
                ' The parameter size is 1, so ADO.NET sends at most the first character of a
                ' longer LotID string.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LotID", SqlDbType.NVarChar, 1)).Value = DBHelper.CheckSqlString(LotID)


                ' The procedure is expected to return a status row whose columns (ErrorNumber,
                ' ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine, ErrorMessage) drive the
                ' checks below.
                DS = GetDataSetFromCommand(cmd)

                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The value is converted implicitly to Integer. A DBNull here throws
                            ' an InvalidCastException, which the Catch block logs and rethrows.
                            errorNumber = DS.Tables(0).Rows(0)("ErrorNumber")

                            If (errorNumber = 0) Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' If the procedure left @RowCount unset, its value is DBNull
                                    ' and CInt throws, which ends in the Catch block rather than a
                                    ' False return.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        ck = True
                                        ' Example: Action 1, ErrorNumber 0, @RowCount 1 and
                                        ' @Identity set: the returned value is converted
                                        ' implicitly and stored in Vehicle.MasterVehicleID. A
                                        ' DBNull identity leaves the property unchanged while the
                                        ' method still returns True.
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                If Not IsDBNull(cmd.Parameters("@Identity").Value) Then
                                                    Vehicle.MasterVehicleID = cmd.Parameters("@Identity").Value
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Example: ErrorNumber 0 but @RowCount 0 returns False
                                        ' with errorNumber still 0. This lets a caller tell "no
                                        ' row affected" apart from a reported error, which sets
                                        ' -1.
                                        ck = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                ck = False
                                ' Logs every diagnostic column of the status row. CStr on a DBNull
                                ' column throws here, which sends control to the Catch block.
                                Dim msg = String.Format("An error ocurred on method {0}, MasterVehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                CStr(DS.Tables(0).Rows(0)("ErrorNumber")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorSeverity")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorState")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorProcedure")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorLine")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorMessage")))
                                _log.Error(msg)

                                ' The caller gets only this fixed text; the procedure's own
                                ' message reaches the log alone.
                                errorMessage = "An error ocurred trying to perform the operation."

                                ' Overwrites the procedure's error number after logging it, so
                                ' callers always see -1 for a reported error, whatever the code
                                ' was.
                                errorNumber = -1
                            End If
                        Else
                            ' This branch and the two below return False without touching
                            ' errorNumber or errorMessage. The caller's ByRef variables keep
                            ' whatever values they held before the call.
                            ck = False
                            _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                        End If
                    Else
                        ck = False
                        _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS.Tables = 0, expecting > 0 ", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                    End If
                Else
                    ck = False
                    _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS variable is nothing", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                End If

            Catch ex As Exception
                ' Logs with the exception attached, then rethrows the same exception so the caller
                ' sees the original stack. The Finally block still runs.
                _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL.", System.Reflection.MethodBase.GetCurrentMethod().Name)), ex)
                ck = False
                Throw
            Finally
                ' Runs on normal return and on rethrow alike, so the command and DataSet are
                ' always disposed before control leaves the method.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If (DS IsNot Nothing) Then DS.Dispose()
                DS = Nothing
            End Try

            ' Reached only when no exception was thrown; ck holds the outcome of the checks above.
            Return ck
        End Function

        ''' <summary>
        ''' Creates, updates or deletes a vehicle-driver link through
        ''' val.AddUpdateOrDeleteMasterVehicleDriver. On Action 1 it writes the new identity into
        ''' the ByRef MasterVehicleDriverID string.
        ''' </summary>
        Public Function AddUpdateOrDeleteMasterVehicleDriver(ByVal MasterVehicleID As Long, _
                                                             ByVal MasterDriverID As Long, _
                                                             ByRef MasterVehicleDriverID As String, _
                                                             ByVal Action As Integer, _
                                                             ByVal AUI As AuthenticatedUserInformation, _
                                                             Optional ByRef errorNumber As Integer = 0, _
                                                             Optional ByRef errorMessage As String = "", _
                                                             Optional ByVal Connection As SqlClient.SqlConnection = Nothing, _
                                                             Optional ByVal transaction As SqlClient.SqlTransaction = Nothing, _
                                                             Optional ByVal LotID As String = "") As Boolean
            Dim ck As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try
                ' Without a transaction, the command is created with no connection. With a
                ' transaction, both Connection and transaction are attached.
                If transaction Is Nothing Then
                    cmd = New SqlClient.SqlCommand("val.AddUpdateOrDeleteMasterVehicleDriver")
                Else
                    cmd = New SqlClient.SqlCommand("val.AddUpdateOrDeleteMasterVehicleDriver", Connection, transaction)
                End If

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlClient.SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(MasterVehicleID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@MasterDriverID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(MasterDriverID)
                ' The caller's current MasterVehicleDriverID is sent as input. On a successful
                ' Action 1 the same variable is overwritten with @Identity.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@MasterVehicleDriverID", SqlDbType.NVarChar, 36)).Value = DBHelper.CheckSqlString(MasterVehicleDriverID)
                ' As in the vehicle write, the size of 1 limits LotID to its first character.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LotID", SqlDbType.NVarChar, 1)).Value = DBHelper.CheckSqlString(LotID)

                ' When no authenticated user is supplied, the fixed name "WCF_Service" is recorded
                ' as the user instead.
                If AUI IsNot Nothing Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = AUI.Username
                Else
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = "WCF_Service"
                End If

                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.NVarChar, 36)).Direction = ParameterDirection.Output

                DS = GetDataSetFromCommand(cmd)

                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            errorNumber = DS.Tables(0).Rows(0)("ErrorNumber")

                            If (errorNumber = 0) Then
                                ' Unlike the vehicle writes, a missing @RowCount parameter is
                                ' logged as a warning here; ck keeps its default of False.
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        ck = True

                                        ' Here success on Action 1 also requires the @Identity
                                        ' parameter to be present. Without it, ck becomes False
                                        ' even though rows were affected.
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                ck = True
                                                If Not IsDBNull(cmd.Parameters("@Identity").Value) Then
                                                    ' The string output is assigned straight to the
                                                    ' ByRef string. A DBNull identity leaves the
                                                    ' caller's value as it was sent.
                                                    MasterVehicleDriverID = cmd.Parameters("@Identity").Value
                                                End If
                                            Else
                                                ck = False
                                            End If
                                        End If
                                    Else
                                        ck = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                Else
                                    _log.Warn("Warning: No contains RowCount.")
                                End If
                            Else
                                ck = False
                                Dim msg = String.Format("An error ocurred on method {0}, MasterVehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                CStr(DS.Tables(0).Rows(0)("ErrorNumber")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorSeverity")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorState")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorProcedure")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorLine")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorMessage")))
                                _log.Error(msg)

                                ' Unlike the vehicle writes, this method appends the procedure's
                                ' own ErrorMessage text to the message returned to the caller.
                                errorMessage = "An error ocurred trying to perform the operation: " & CStr(DS.Tables(0).Rows(0)("ErrorMessage"))

                                ' The real error number survives only in the log line above; the
                                ' caller receives -1.
                                errorNumber = -1
                            End If
                        Else
                            ' These three structural failures leave errorNumber and errorMessage
                            ' at whatever the caller passed in.
                            ck = False
                            _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                        End If
                    Else
                        ck = False
                        _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS.Tables = 0, expecting > 0 ", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                    End If
                Else
                    ck = False
                    _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS variable is nothing", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                End If

            Catch ex As Exception
                _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL.", System.Reflection.MethodBase.GetCurrentMethod().Name)), ex)
                ck = False
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If (DS IsNot Nothing) Then DS.Dispose()
                DS = Nothing
            End Try

            Return ck
        End Function

        Public Function RetrieveVehicles(Optional ByVal LicensePlate As String = "", Optional ByVal LicensePlateState As String = "", Optional MasterVehicleID As Long = -1) As List(Of Vehicle)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dsVehicle As DataSet = Nothing

            Try
                ' The command is created without a connection or transaction, so reads do not join
                ' a caller's transaction.
                cmd = New SqlClient.SqlCommand("val.RetrieveVehicles")

                If MasterVehicleID > 0 Then
                    cmd.Parameters.Add("@MasterVehicleID", SqlDbType.BigInt).Value = DBHelper.CheckSqlBigInt(MasterVehicleID)
                Else
                    ' Each plate filter is added only when non-empty. Example: ("ABC123", "", -1)
                    ' sends only @License, and calling with all defaults runs the procedure with
                    ' no parameters.
                    If Not String.IsNullOrEmpty(LicensePlate) Then cmd.Parameters.Add("@License", SqlDbType.NVarChar, 50).Value = LicensePlate
                    If Not String.IsNullOrEmpty(LicensePlateState) Then cmd.Parameters.Add("@LicenseStateAbbrev", SqlDbType.NVarChar, 50).Value = LicensePlateState
                End If

                ' Setting CommandType after adding parameters is fine: only the command text and
                ' parameter collection matter until execution.
                cmd.CommandType = CommandType.StoredProcedure

                dsVehicle = GetDataSetFromCommand(cmd)

                If Not dsVehicle Is Nothing AndAlso dsVehicle.Tables.Count > 0 Then
                    If dsVehicle.Tables(0).Rows.Count > 0 Then
                        ' Each row of the first table becomes one Vehicle, mapped by
                        ' ConnectionHelper.ConvertToList.
                        Dim oVehicleList = ConnectionHelper.ConvertToList(Of Vehicle)(dsVehicle.Tables(0))
                        If dsVehicle.Tables.Count > 1 Then
                            ' A second result table, when present, is attached as Drivers to the
                            ' first vehicle in the list only. Other vehicles in a multi-row result
                            ' get no drivers from this call.
                            oVehicleList(0).Drivers = ConnectionHelper.ConvertToList(Of Driver)(dsVehicle.Tables(1))
                        End If
                        ' The list is built before the Finally block disposes the DataSet; that
                        ' order keeps the table readable during conversion.
                        Return oVehicleList
                    Else
                        '' No matching records found 
                        Return Nothing
                    End If
                Else
                    ' Both "no rows" and "no tables" return Nothing, not an empty list, so callers
                    ' must check for Nothing before using the result.
                    Return Nothing
                End If

            Catch ex As Exception
                ' Logs and rethrows; the method never returns Nothing because of an exception.
                _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL.", System.Reflection.MethodBase.GetCurrentMethod().Name)), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not dsVehicle Is Nothing Then dsVehicle.Dispose()
                dsVehicle = Nothing
            End Try
        End Function

        Public Function RetrieveVehicles_Drivers(Optional MasterVehicleID As Long = -0) As List(Of Vehicle_Driver)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim dsVehicle_Driver As DataSet = Nothing

            Try
                cmd = New SqlClient.SqlCommand("val.RetrieveVehicles_Drivers")

                If MasterVehicleID > 0 Then
                    ' Only a positive ID filters the procedure. Zero and negative values both fall
                    ' through to the unfiltered call.
                    cmd.Parameters.Add("@MasterVehicleID", SqlDbType.BigInt).Value = DBHelper.CheckSqlBigInt(MasterVehicleID)
                End If
                cmd.CommandType = CommandType.StoredProcedure

                dsVehicle_Driver = GetDataSetFromCommand(cmd)

                If Not dsVehicle_Driver Is Nothing AndAlso dsVehicle_Driver.Tables.Count > 0 Then
                    If dsVehicle_Driver.Tables(0).Rows.Count > 0 Then
                        ' Converts only the first result table. Any further tables the procedure
                        ' returns are ignored.
                        Return ConnectionHelper.ConvertToList(Of Vehicle_Driver)(dsVehicle_Driver.Tables(0))
                    Else
                        '' No matching records found 
                        Return Nothing
                    End If
                Else
                    ' As in RetrieveVehicles, an empty or missing result gives Nothing rather than
                    ' an empty list.
                    Return Nothing
                End If

            Catch ex As Exception
                ' Exceptions are logged with the method name and rethrown unchanged.
                _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL.", System.Reflection.MethodBase.GetCurrentMethod().Name)), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not dsVehicle_Driver Is Nothing Then dsVehicle_Driver.Dispose()
                dsVehicle_Driver = Nothing
            End Try
        End Function

        Public Function AddUpdateVehicleFromMaster(ByRef Vehicle As Vehicle, _
                                                   ByVal Action As Integer, _
                                                   ByVal UserName As String, _
                                                   Optional ByRef errorNumber As Integer = 0, _
                                                   Optional ByRef errorMessage As String = "", _
                                                   Optional ByVal Connection As SqlClient.SqlConnection = Nothing, _
                                                   Optional ByVal transaction As SqlClient.SqlTransaction = Nothing) As Boolean
            Dim ck As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try
                ' Without a transaction, a supplied Connection is still attached. This differs
                ' from the vehicle-driver method, which attaches no connection in that case.
                If transaction Is Nothing Then
                    cmd = New SqlClient.SqlCommand("val.[AddUpdateVehiclesFromMaster]")
                    If Connection IsNot Nothing Then cmd.Connection = Connection
                Else
                    cmd = New SqlClient.SqlCommand("val.[AddUpdateVehiclesFromMaster]", Connection, transaction)
                End If

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlClient.SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(Vehicle.MasterVehicleID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@License", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.License)
                ' Like the first write method, this one sends the unmodified License as the
                ' normalized value too.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LicenseNormalized", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.License)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LicenseStateAbbrev", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.LicenseStateAbbrev)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@VIN", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.VIN)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@MakeID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.MakeID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ModelID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.ModelID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ColorID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.ColorID)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.Notes)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@NewModelDesc", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.NewModelDesc)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@NewMakeDesc", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.NewMakeDesc)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@NewColorDesc", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.NewColorDesc)
                cmd.Parameters.Add(New SqlClient.SqlParameter("@IsRental", SqlDbType.Bit)).Value = Vehicle.IsRental
                ' UserName is passed through unchanged; nothing here replaces a Nothing or empty
                ' name.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.NVarChar, 36)).Direction = ParameterDirection.Output

                DS = GetDataSetFromCommand(cmd)

                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' Same status-row contract as the other writes: ErrorNumber 0 means
                            ' the procedure reported success, subject to the @RowCount check
                            ' below.
                            errorNumber = DS.Tables(0).Rows(0)("ErrorNumber")

                            If (errorNumber = 0) Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' A positive @RowCount is required for True; 0 gives False
                                    ' with a warning and errorNumber left at 0.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        ck = True
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                If Not IsDBNull(cmd.Parameters("@Identity").Value) Then
                                                    ' The identity goes into VehicleID, so
                                                    ' MasterVehicleID keeps the value that was sent in
                                                    ' @MasterVehicleID.
                                                    Vehicle.VehicleID = cmd.Parameters("@Identity").Value
                                                End If
                                            End If
                                        End If
                                    Else
                                        ck = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                ck = False
                                Dim msg = String.Format("An error ocurred on method {0}, MasterVehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                CStr(DS.Tables(0).Rows(0)("ErrorNumber")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorSeverity")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorState")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorProcedure")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorLine")),
                                                CStr(DS.Tables(0).Rows(0)("ErrorMessage")))
                                _log.Error(msg)

                                ' Fixed text only; the procedure's message appears only in the log
                                ' entry above.
                                errorMessage = "An error ocurred trying to perform the operation."

                                ' The procedure's error number is replaced by -1 for the caller
                                ' after being logged.
                                errorNumber = -1
                            End If
                        Else
                            ' The structural failure branches return False without changing
                            ' errorNumber or errorMessage.
                            ck = False
                            _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                        End If
                    Else
                        ck = False
                        _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS.Tables = 0, expecting > 0 ", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                    End If
                Else
                    ck = False
                    _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL. DS variable is nothing", System.Reflection.MethodBase.GetCurrentMethod().Name)))
                End If

            Catch ex As Exception
                ' The exception is logged and rethrown; the Finally block then disposes the
                ' command and DataSet.
                _log.Error((String.Format("An error ocurred on method {0}, MasterVehicleDAL.", System.Reflection.MethodBase.GetCurrentMethod().Name)), ex)
                ck = False
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If (DS IsNot Nothing) Then DS.Dispose()
                DS = Nothing
            End Try

            ' Returned only on the non-exception path, after the Finally cleanup has run.
            Return ck
        End Function
    End Class
End Namespace
