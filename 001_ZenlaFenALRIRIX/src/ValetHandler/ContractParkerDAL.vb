' Reads and writes contract parker records through stored procedures in the val schema. Each
' method builds a SqlCommand, runs it through the inherited GetDataSetFromCommand, then disposes
' the command and result set in its Finally block. Lookups either page through a filtered list,
' returning a copied DataTable and a record count, or build one ContractParker with its driver,
' vehicle and access groups from the result sets of the same retrieval procedure. Saving opens its
' own connection and transaction, saves the vehicle, then the driver, then the parker with its
' access groups as a table-valued parameter, and commits only when the procedure reports error
' number 0 and a positive row count. The retrieval and save methods reload the PropertyID setting
' into the shared _PropertyID field before use.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Data.SqlClient
Imports System.Reflection

Namespace ValetHandler
    Public Class ContractParkerDAL
        Inherits GenericDALv2(Of ContractParker)

        ''' <summary>
        ''' Returns one page of contract parkers into dt and the total into RecordCount. Filters are
        ''' added only when non-empty, so an all-empty search sends just the paging, status and
        ''' output parameters. Any exception is logged and rethrown, so the method returns True or
        ''' throws and never returns False.
        ''' </summary>
        Public Function RetrieveContractParkers(LastName As String, FirstName As String,
                                       License As String, PlayerCard As String, VIPNumber As String, TicketNumber As String, Status As String, _
                                   PageNumber As Integer, PageSize As Integer,
                                   SortFields As String, SortOrder As String,
                                   ByRef RecordCount As Integer, ByRef dt As DataTable,
                                   Optional AutoComplete As Integer = 0,
                                   Optional ConnectionString As String = "") As Boolean

            Dim cmd As SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlCommand("[val].[RetrieveContractParkers]") ' creating procedure
                cmd.CommandType = Data.CommandType.StoredProcedure

                'cleaning parameters
                cmd.Parameters.Clear()
                ' dt is cleared up front, so a call that finds no rows hands back Nothing rather
                ' than the previous page's table.
                If dt IsNot Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If

                If Not String.IsNullOrEmpty(LastName) Then
                    cmd.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
                End If

                If Not String.IsNullOrEmpty(FirstName) Then
                    cmd.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName
                End If

                If Not String.IsNullOrEmpty(License) Then
                    cmd.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
                End If
                If Not String.IsNullOrEmpty(PlayerCard) Then
                    cmd.Parameters.Add("@PlayerCard", SqlDbType.NVarChar).Value = PlayerCard
                End If


                If Not String.IsNullOrEmpty(VIPNumber) Then
                    cmd.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
                End If

                If Not String.IsNullOrEmpty(TicketNumber) Then
                    cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
                End If

                ' Status "1" sends @IsActive = True, any other non-empty text such as "0" or "2"
                ' sends False, and an empty or null Status sends DBNull.
                If Not String.IsNullOrEmpty(Status) Then
                    If Status.Equals("1") Then
                        cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = True
                    Else : cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = False
                    End If

                Else
                    cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value

                End If

                cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
                ' A PageSize of -1 leaves @intPageSize off the command, so the procedure's own
                ' default applies.
                If PageSize <> -1 Then
                    cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
                End If

                ' The total is requested only for page 1. On later pages RecordCount keeps
                ' whatever the caller passed in, unless the procedure still fills @pRecordCount.
                If PageNumber = 1 Then
                    cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
                Else
                    cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
                End If

                If Not String.IsNullOrEmpty(SortFields) Then
                    cmd.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
                End If

                ' @strSortOrder is added only when SortFields is non-empty, so a SortOrder given
                ' without sort fields is not sent.
                If Not String.IsNullOrEmpty(SortFields) Then
                    cmd.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
                End If

                ' The output parameter has to be on the command before it runs so its value can be
                ' read back further down.
                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' The setting is read as a String and compared with 1 through implicit conversion.
                ' With the default "1" no @PropertyID is sent; a setting of "3" sends @PropertyID
                ' = 3.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                ' Only the value 1 turns on autocomplete mode; any other AutoComplete value leaves
                ' the parameter off.
                If AutoComplete = 1 Then cmd.Parameters.Add("@ForAutoComplete", SqlDbType.Int).Value = AutoComplete
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    ds = GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    ds = GetDataSetFromCommand(cmd)
                End If

                ' Only the first result set is used. It is copied because ds is disposed in the
                ' Finally block.
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            dt = ds.Tables(0).Copy
                        End If
                    End If
                End If

                'get pcount output parameter
                If cmd.Parameters.Contains("@pRecordCount") Then
                    ' RecordCount is only overwritten when the procedure returned a non-null
                    ' count.
                    If Not IsDBNull(cmd.Parameters("@pRecordCount").Value) Then
                        RecordCount = cmd.Parameters("@pRecordCount").Value
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", MethodBase.GetCurrentMethod.Name), ex)
                Throw
            Finally
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                GC.Collect()
            End Try

            Return True


        End Function

        ''' <summary>
        ''' Loads one contract parker, looked up by ID or by ticket or VIP number, and attaches its
        ''' driver, vehicle and access groups from the following result sets. Errors are logged and
        ''' swallowed, so callers get Nothing for both "not found" and "failed".
        ''' </summary>
        Public Function RetrieveContractParker(ContractParkerID As Long, Optional TicketNumber As String = "", Optional VIPNumber As String = "", Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As ContractParker

            Dim cmd As SqlCommand
            Dim ds As DataSet
            Dim r As ContractParker

            Try
                cmd = New SqlCommand("val.RetrieveContractParkers") ' creating procedure
                cmd.CommandType = Data.CommandType.StoredProcedure

                'cleaning parameters
                cmd.Parameters.Clear()

                ' With no ticket and no VIP number the lookup is by ContractParkerID. Otherwise
                ' the ID is sent as -1 and exactly one of the two numbers is added. With
                ' TicketNumber "A1" and an empty VIPNumber, for example, the command carries
                ' @ContractParkerID = -1 and @TicketNumber = "A1". If both numbers are given,
                ' neither is added and only the -1 ID is sent.
                If String.IsNullOrEmpty(TicketNumber) And String.IsNullOrEmpty(VIPNumber) Then
                    cmd.Parameters.Add("@ContractParkerID", SqlDbType.BigInt).Value = ContractParkerID
                Else
                    cmd.Parameters.Add("@ContractParkerID", SqlDbType.BigInt).Value = -1
                    If Not String.IsNullOrEmpty(TicketNumber) And String.IsNullOrEmpty(VIPNumber) Then
                        cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
                    ElseIf Not String.IsNullOrEmpty(VIPNumber) And String.IsNullOrEmpty(TicketNumber) Then
                        cmd.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
                    End If
                End If

                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' The connection travels on the command itself. A ConnectionString takes
                ' precedence over conn, and when both are empty the command has no connection of
                ' its own.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                Else
                    cmd.Connection = conn
                End If

                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            'there is data at least on the ContractPaker Table
                            r = ConnectionHelper.ConvertToList(Of ContractParker)(ds.Tables(0)).Item(0)

                            'On table 0 there is the contractparker info
                            'On table 1 there is the driver info
                            'On table 2 there is the vehicle info
                            'On table 3 there is an access group list

                            If ds.Tables.Count > 1 Then
                                If ds.Tables(1).Rows.Count > 0 Then
                                    ' Driver and Vehicle each take only the first row of their
                                    ' result set, while AccessGroups takes every row. Each is left
                                    ' untouched when its set is absent or empty.
                                    r.Driver = ConnectionHelper.ConvertToList(Of Driver)(ds.Tables(1)).Item(0)
                                End If
                            End If

                            If ds.Tables.Count > 2 Then
                                If ds.Tables(2).Rows.Count > 0 Then
                                    r.Vehicle = ConnectionHelper.ConvertToList(Of Vehicle)(ds.Tables(2)).Item(0)

                                End If
                            End If

                            If ds.Tables.Count > 3 Then
                                If ds.Tables(3).Rows.Count > 0 Then
                                    r.AccessGroups = ConnectionHelper.ConvertToList(Of AccessGroup)(ds.Tables(3))
                                End If
                            End If


                        Else
                            ' No row in the first set means not found, even if later sets have
                            ' data.
                            r = Nothing
                        End If
                    Else
                        r = Nothing
                    End If
                Else
                    r = Nothing
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", MethodBase.GetCurrentMethod.Name), ex)
                r = Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing


                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

            End Try

            Return r

        End Function

        ''' <summary>
        ''' Inserts, edits, deletes, undeletes or inactivates a contract parker inside one
        ''' transaction on a connection opened here. The vehicle and driver are saved through their
        ''' own DAL classes on the same connection and transaction, so a rollback also undoes them.
        ''' The passed object is updated in place with new VehicleID, DriverID and, on insert,
        ''' ContractParkerID. Failures return False with ErrorMessage filled rather than throwing.
        ''' </summary>
        Public Function AddUpdateOrDeleteContractParker(ContractParker As ContractParker, Action As Enums.Actions, UserName As String, ByRef ErrorID As Integer, Optional Start As String = "", Optional [End] As String = "", Optional ByRef ErrorMessage As String = "", Optional ConnectionString As String = "") As Boolean

            Dim success As Boolean
            Dim ret As Integer
            Dim cmd As SqlCommand
            Dim ds As DataSet
            ' This placeholder connection is replaced below by ConnectionHelper.GetConnection, and
            ' the Finally block closes whichever connection ends up here.
            Dim conn As New SqlConnection
            Dim trans As SqlTransaction
            Dim dDAL As New ValetHandler.DriversDAL
            Dim vDAL As New ValetHandler.VehicleRequestsDAL
            Dim authuser As New BRAMEVEX_Objects.AuthenticatedUserInformation

            Try

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    conn = ConnectionHelper.GetConnection(ConnectionString)
                Else ' set the connection string to the default connection string configured in config file
                    conn = ConnectionHelper.GetConnection(ConnectionHelper.DefaultConnectionString)
                End If
                conn.Open()
                ' Every command below must be given this same connection and transaction, or its
                ' work falls outside the commit or rollback.
                trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                cmd = New SqlCommand("val.AddUpdateOrDeleteContractParker", conn, trans)
                cmd.Parameters.Add(New SqlParameter("@ContractParkerID", SqlDbType.Int)).Value = ContractParker.ContractParkerID

                ' Any action other than Delete, Undelete and Inactivate, such as Insert or Edit,
                ' takes the full branch that also saves the vehicle, driver and access groups.
                If Not (Action = Enums.Actions.Delete) And Not (Action = Enums.Actions.Undelete) And _
                    Not (Action = Enums.Actions.Inactivate) Then

                    authuser.Username = UserName
                    ' A VehicleID of -1 marks a vehicle not yet saved. It is inserted and its new
                    ' ID copied onto the parker; otherwise an attached vehicle is edited. With no
                    ' Vehicle object, nothing is saved and the existing VehicleID is sent as is.
                    If Not ContractParker.VehicleID = -1 Then
                        If Not ContractParker.Vehicle Is Nothing Then
                            ' Throwing here sends control to the outer Catch, which rolls back the
                            ' transaction and returns False.
                            If Not vDAL.AddUpdateOrDeleteVehicle(ContractParker.Vehicle, Enums.Actions.Edit, authuser, 0, "", conn, trans) Then Throw New Exception("An error ocurred processing Vehicle")
                        End If
                    Else
                        If Not ContractParker.Vehicle Is Nothing Then
                            If vDAL.AddUpdateOrDeleteVehicle(ContractParker.Vehicle, Enums.Actions.Insert, authuser, 0, "", conn, trans) Then
                                ContractParker.VehicleID = ContractParker.Vehicle.VehicleID
                            Else : Throw New Exception("An error ocurred processing Vehicle")
                            End If
                        End If
                    End If

                    ' The vehicle is saved before the driver so the driver can be saved pointing
                    ' at the vehicle's final ID, including one created a moment ago.
                    If Not ContractParker.Driver Is Nothing Then ContractParker.Driver.VehicleID = ContractParker.VehicleID

                    ' Because of the order above, @VehicleID carries the ID of a vehicle inserted
                    ' in this same call.
                    cmd.Parameters.Add("@VehicleID", System.Data.SqlDbType.BigInt).Value = DBHelper.CheckSqlBigInt(ContractParker.VehicleID)

                    'Driver Actions
                    If Not ContractParker.DriverID = -1 Then
                        If Not ContractParker.Driver Is Nothing Then
                            ' The driver follows the same -1 rule as the vehicle: -1 means insert
                            ' and copy back the new DriverID, any other value means edit. A
                            ' failure throws into the rollback path.
                            If Not dDAL.AddUpdateOrDeleteDriver(ContractParker.Driver, Enums.Actions.Edit, UserName, 0, conn, trans) Then Throw New Exception("An error ocurred processing Driver")
                        End If
                    Else
                        If Not ContractParker.Driver Is Nothing Then
                            If dDAL.AddUpdateOrDeleteDriver(ContractParker.Driver, Enums.Actions.Insert, UserName, 0, conn, trans) Then
                                ContractParker.DriverID = ContractParker.Driver.DriverID
                            Else : Throw New Exception("An error ocurred processing Driver")
                            End If
                        End If

                    End If

                    'Adding driverID to the contract parker
                    cmd.Parameters.Add("@DriverID", System.Data.SqlDbType.BigInt).Value = DBHelper.CheckSqlBigInt(ContractParker.DriverID)


                    'Contract Parker properties
                    cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar, 13).Value = DBHelper.CheckSqlString(ContractParker.TicketNumber)
                    ' ValidthroughDate is mandatory so if it is empty we have to send system.dbnull.value
                    If (Not DBHelper.IsEmptyDotNetDateTime(ContractParker.ValidThroughDate)) Then cmd.Parameters.Add("@ValidThroughDate", SqlDbType.NVarChar).Value = ContractParker.ValidThroughDate.ToString("yyyy-MM-dd")
                    cmd.Parameters.Add("@Active", SqlDbType.Bit).Value = ContractParker.Active

                    ' Only a positive time zone ID is sent; zero or a negative value goes as
                    ' DBNull.
                    If ContractParker.AccessTimeZoneID > 0 Then
                        cmd.Parameters.Add("@AccessTimeZoneID", System.Data.SqlDbType.Int).Value = DBHelper.CheckSqlInt(ContractParker.AccessTimeZoneID)
                    Else : cmd.Parameters.Add("@AccessTimeZoneID", System.Data.SqlDbType.Int).Value = DBNull.Value
                    End If

                    cmd.Parameters.Add("@GarageStatus", SqlDbType.NVarChar).Value = ContractParker.GarageStatus
                    cmd.Parameters.Add("@SharedAccountID", SqlDbType.Int).Value = ContractParker.SharedAccountID

                    cmd.Parameters.Add("@IsPassbackControlled", SqlDbType.Bit).Value = ContractParker.IsPassbackControlled

                    'Creating a table parameter
                    cmd.Parameters.Add("@AccessGroupList", SqlDbType.Structured).Value = CreateAccessGroupList(ContractParker)


                Else
                    'The cud has been simplified so no need to process other parameters
                    ' ValidThroughDate is mandatory so if it is empty we have to send system.dbnull.value
                    If (Not DBHelper.IsEmptyDotNetDateTime(ContractParker.ValidThroughDate)) Then cmd.Parameters.Add("@ValidThroughDate", SqlDbType.DateTime).Value = ContractParker.ValidThroughDate.ToString("yyyy-MM-dd")
                    ' Delete, Undelete and Inactivate send only the validity date, the Active flag
                    ' and the Start and End strings, each of the latter limited to 13 characters.
                    cmd.Parameters.Add("@Active", SqlDbType.Bit).Value = ContractParker.Active

                    cmd.Parameters.Add("@Start", SqlDbType.NVarChar, 13).Value = DBHelper.CheckSqlString(Start)
                    cmd.Parameters.Add("@End", SqlDbType.NVarChar, 13).Value = DBHelper.CheckSqlString([End])

                End If

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' The Actions enum goes to the procedure as its integer value.
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are outputs read after the call to decide on commit and
                ' to return the new ID.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                cmd.CommandType = CommandType.StoredProcedure

                If String.IsNullOrEmpty(ConnectionString) Then
                    ds = GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    ds = GetDataSetFromCommand(cmd)
                End If

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first result set is expected to carry an
                            ' ErrorNumber column, where 0 means the procedure succeeded.
                            ret = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ret = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Success needs both ErrorNumber 0 and at least one affected
                                    ' row. If @RowCount is missing from the command, success stays
                                    ' False and the transaction is neither committed nor rolled
                                    ' back here; it is disposed in the Finally block.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        success = True
                                        Try
                                            ' A failed commit is rethrown to the outer Catch,
                                            ' which logs it, fills ErrorMessage and returns False.
                                            trans.Commit()
                                        Catch
                                            Throw
                                        End Try

                                        If Action = Enums.Actions.Insert Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - ContractParker activated.")
                                                ' Only an Insert copies the new identity back onto
                                                ' the passed object, so the caller can use the
                                                ' generated ID.
                                                ContractParker.ContractParkerID = CType(cmd.Parameters("@Identity").Value, Integer)
                                            End If
                                        End If
                                    Else
                                        ' A clean run that touched no rows is treated as a failure
                                        ' and undone. Any error from the rollback itself is
                                        ' ignored.
                                        Try
                                            trans.Rollback()
                                        Catch
                                        End Try
                                        success = False
                                        ErrorMessage = "Warning: Operation executed without error, but Row Count equals 0."
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                success = False
                                Try
                                    trans.Rollback()
                                Catch
                                End Try
                                _log.Info("Registration ContractParker Falied")
                                ErrorMessage = "Registration ContractParker Falied"
                                ' Error number 100 is the only value copied into ErrorID, and it
                                ' keeps the generic failure message. Every other error number
                                ' leaves ErrorID unchanged and replaces ErrorMessage with the
                                ' procedure's error details.
                                If ret = 100 Then
                                    ErrorID = ret
                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        ' The error columns ErrorSeverity, ErrorState,
                                        ' ErrorProcedure, ErrorLine and ErrorMessage are read from
                                        ' the same first row as ErrorNumber.
                                        ErrorMessage = String.Format("An error ocurred on method {0}, ContractParkerDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", MethodBase.GetCurrentMethod.Name, CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage")))
                                        _log.Error(String.Format("An error ocurred on method {0}, ContractParkerDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", MethodBase.GetCurrentMethod.Name, CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                                    End If

                                End If

                            End If
                        Else


                            ' An empty first result set means no ErrorNumber could be read, so the
                            ' work is rolled back and reported as a failure.
                            Try
                                trans.Rollback()
                            Catch
                            End Try
                            success = False
                            ErrorMessage = String.Format("An error ocurred on method {0}, ContractParkerDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", MethodBase.GetCurrentMethod.Name)
                            _log.Error(String.Format("An error ocurred on method {0}, ContractParkerDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", MethodBase.GetCurrentMethod.Name))
                        End If
                    Else


                        Try
                            trans.Rollback()
                        Catch
                        End Try
                        success = False
                        ErrorMessage = String.Format("An error ocurred on method {0}, ContractParkerDAL. DS.Tables = 0, expecting > 0 ", MethodBase.GetCurrentMethod.Name)
                        _log.Error(String.Format("An error ocurred on method {0}, ContractParkerDAL. DS.Tables = 0, expecting > 0 ", MethodBase.GetCurrentMethod.Name))
                    End If
                Else


                    Try
                        trans.Rollback()
                    Catch
                    End Try
                    success = False
                    ErrorMessage = String.Format("An error ocurred on method {0}, ContractParkerDAL. DS variable is nothing", MethodBase.GetCurrentMethod.Name)
                    _log.Error(String.Format("An error ocurred on method {0}, ContractParkerDAL. DS variable is nothing", MethodBase.GetCurrentMethod.Name))
                End If

            Catch ex As Exception
                ' The exception text is appended to the message so callers see the cause without
                ' reading the log.
                ErrorMessage = String.Format("An error ocurred on method {0}, ContractParkerDAL.", MethodBase.GetCurrentMethod.Name) & ex.Message
                _log.Error(String.Format("An error ocurred on method {0}, ContractParkerDAL.", MethodBase.GetCurrentMethod.Name), ex)
                Try
                    ' trans may be Nothing if the failure happened before BeginTransaction, so any
                    ' error from this rollback is swallowed.
                    trans.Rollback()
                Catch
                End Try
                success = False
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing

                ' The transaction is disposed before its connection is closed. Disposing an
                ' uncommitted transaction does not commit it.
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn IsNot Nothing Then
                    conn.Close()
                    conn.Dispose()
                End If

                dDAL = Nothing
                vDAL = Nothing
                authuser = Nothing

                If conn IsNot Nothing Then If conn.State <> ConnectionState.Open Then conn.Close()
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return success

        End Function

        ''' <summary>
        ''' Checks for a duplicate: returns True when some contract parker other than
        ''' ContractParkerID matches the given VIP number, ticket number, license, state or vehicle.
        ''' Any failure returns False, the same answer as "no duplicate".
        ''' </summary>
        Public Function ExistsContractParkers(ContractParkerID As Integer, VIPNumber As String, TicketNumber As String, VehicleID As Integer, License As String, StateAbbrev As String) As Boolean

            Dim cmd As SqlCommand
            Dim ds As DataSet
            Dim success As Boolean = False

            Try
                cmd = New SqlCommand("[val].[RetrieveContractParkers]") ' creating procedure
                cmd.CommandType = Data.CommandType.StoredProcedure

                'cleaning parameters
                cmd.Parameters.Clear()
                If Not String.IsNullOrEmpty(VIPNumber) Then
                    cmd.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
                End If
                If Not String.IsNullOrEmpty(TicketNumber) Then
                    cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
                End If
                If Not String.IsNullOrEmpty(License) Then
                    cmd.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
                End If
                If Not String.IsNullOrEmpty(StateAbbrev) Then
                    cmd.Parameters.Add("@StateAbbrev", SqlDbType.NVarChar).Value = StateAbbrev
                End If

                ' A VehicleID of zero or less is left off the filter.
                If VehicleID > 0 Then
                    cmd.Parameters.Add("@VehicleID", SqlDbType.BigInt).Value = VehicleID
                End If

                cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = 1
                ' Page 1 with page size 0 and @ForValidation = 1 asks the procedure for its
                ' validation matches instead of the normal paging; the count is not requested.
                cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = 0
                cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
                cmd.Parameters.Add("@ForValidation", SqlDbType.Bit).Value = 1
                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' No rows means no duplicate. One row is a duplicate only when it is a
                        ' different parker: with ContractParkerID 42, a single row with ID 42
                        ' returns False and a row with ID 57 returns True. Two or more rows always
                        ' return True.
                        If ds.Tables(0).Rows.Count = 0 Then
                            success = False
                        Else
                            If ds.Tables(0).Rows.Count = 1 Then
                                ' The IDs are compared as text, so the row's ContractParkerID must
                                ' format the same way as the Integer argument to count as the same
                                ' record.
                                If ds.Tables(0).Rows(0)("ContractParkerID").ToString.Equals(ContractParkerID.ToString) Then
                                    success = False
                                Else : success = True
                                End If
                            Else : success = True
                            End If
                        End If
                    Else : success = False
                    End If
                Else : success = False
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveContractParkers"), ex)
                success = False
            Finally
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                GC.Collect()
            End Try

            Return success


        End Function

        ''' <summary>
        ''' Runs the garage status reset procedure for one parker when ContractParkerID is positive,
        ''' or without an ID when it is left at -1. The result set is not inspected, so True means
        ''' only that no exception occurred.
        ''' </summary>
        Public Function ResetContractParkerGarageStatus(Optional ByVal ContractParkerID As Integer = -1, Optional ByVal ConnectionString As String = "") As Boolean
            Dim cmd As SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlCommand("val.[ResetContractParkerGarageStatus]") ' creating procedure
                cmd.CommandType = Data.CommandType.StoredProcedure

                'cleaning parameters
                cmd.Parameters.Clear()
                If ContractParkerID > 0 Then cmd.Parameters.Add("@ContractParkerID", SqlDbType.Int).Value = ContractParkerID

                ' A ConnectionString is attached to the command; with none, the command goes to
                ' GetDataSetFromCommand without a connection of its own.
                If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)

                ds = GetDataSetFromCommand(cmd)

                Return True

            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod.ReflectedType.FullName, MethodBase.GetCurrentMethod.Name), ex)
                Return False
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

        End Function

        Public Function UpdateContractParkerGarageStatus(ContractParkerID As Integer, Status As String) As Boolean
            Dim cmd As SqlCommand
            Dim ds As DataSet
            Dim success As Boolean

            Try
                cmd = New SqlCommand("val.[UpdateContractParkerGarageStatus]") ' creating procedure
                cmd.CommandType = Data.CommandType.StoredProcedure

                'cleaning parameters
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ContractParkerID", SqlDbType.Int).Value = ContractParkerID
                cmd.Parameters.Add("@GarageStatus", SqlDbType.NVarChar).Value = Status
                cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first result set carries ErrorNumber, where 0
                            ' means the procedure succeeded, the same convention
                            ' AddUpdateOrDeleteContractParker uses.
                            Dim ret As Integer = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ret = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        success = True
                                    Else
                                        success = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                success = False
                                _log.Info("Update Contract Parker Garage Status failed.")
                                ' Error number 100 is logged only by the Info line above; any
                                ' other number also logs the procedure's full error details.
                                If ret = 100 Then

                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, garagestatus. ErrorNumber:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", MethodBase.GetCurrentMethod.Name, CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                                    End If
                                End If
                            End If
                        Else
                            success = False
                            _log.Error(String.Format("An error ocurred on method {0}, garagestatus. DS.Tables(0).Rows.Count = 0, expecting > 0 ", MethodBase.GetCurrentMethod.Name))
                        End If
                    Else
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, garagestatus. DS.Tables = 0, expecting > 0 ", MethodBase.GetCurrentMethod.Name))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, garagestatus. DS variable is nothing", MethodBase.GetCurrentMethod.Name))
                End If

            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod.ReflectedType.FullName, MethodBase.GetCurrentMethod.Name), ex)
                success = False
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return success
        End Function

        Private Function CreateAccessGroupList(contractparker As ContractParker) As System.Data.DataTable
            'Create new temp table
            Dim tmp As New System.Data.DataTable("temp")

            ' Add columns to the data table. 
            Dim c1 As New System.Data.DataColumn("ContractParkerID", System.Type.GetType("System.Int32"))
            Dim c3 As New System.Data.DataColumn("AccessGroupID", System.Type.GetType("System.Int32"))

            tmp.Columns.Add(c1)
            tmp.Columns.Add(c3)

            If Not contractparker.AccessGroups Is Nothing Then
                For Each w As BRAMEVEX_Objects.AccessGroup In contractparker.AccessGroups
                    ' New Object(1) gives two slots, index 0 for ContractParkerID and index 1 for
                    ' AccessGroupID, in the same order as the columns.
                    Dim tmpRow() As Object = New Object(1) {}

                    tmpRow(0) = contractparker.ContractParkerID ' The structure of the row for this table ContractParkersAssignation
                    tmpRow(1) = w.AccessGroupID
                    tmp.Rows.Add(tmpRow)
                Next
            End If

            Return tmp

        End Function
    End Class

End Namespace
