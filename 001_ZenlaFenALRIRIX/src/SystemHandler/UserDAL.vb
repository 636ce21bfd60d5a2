' Data access for user records, built on GenericDALv2. Each public method builds a SqlCommand for
' one stored procedure in the syst schema and hands it to the inherited GetListFromCommand,
' GetItemFromCommand or GetDataSetFromCommand helpers. Lookups map rows to User objects. The write
' methods read a status row (ErrorNumber plus error details) and the @RowCount output to decide
' success. Procedures that accept a property get PropertyID from configuration on each call,
' stored in the shared _PropertyID field. The Check methods share one access procedure and return
' False on any failure instead of rethrowing.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Namespace SystemHandler
Public Class UserDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.User)

    ''' <summary>
    ''' Optional arguments act as filters: each is added only when it differs from its default, so
    ''' an omitted filter leaves the procedure's own default in effect. A non-empty conn_string
    ''' takes precedence over conn; with neither, the inherited helper picks the connection.
    ''' </summary>
    Public Function RetrieveUsers(Optional ByVal UserID As Integer = -1, _
                                  Optional ByVal FilterFirstName As String = "", _
                                  Optional ByVal FilterLastName As String = "", _
                                  Optional ByVal FilterUserName As String = "", _
                                  Optional ByVal ActiveUsers As Boolean = True, _
                                  Optional ByVal DisableUsers As Boolean = False, _
                                  Optional ByVal conn_string As String = "", _
                                  Optional ByVal conn As SqlConnection = Nothing, Optional ByVal ReturnAllUsers As Boolean = False) As List(Of User)

        ' A reference-type local starts as Nothing, so the Finally block can tell whether the
        ' command was ever created and needs disposal.
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("syst.RetrieveUsers")
            cmd.CommandType = CommandType.StoredProcedure

            ' -1 is the "no user" value; any other number, including 0, is sent as @UserID.
            If UserID <> -1 Then
                cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
            End If
            ' Empty filters are skipped, and because VB string comparison treats Nothing as equal
            ' to "", a Nothing filter is skipped as well.
            If FilterFirstName <> "" Then
                cmd.Parameters.Add(New SqlParameter("@FilterFirstName", SqlDbType.NVarChar)).Value = FilterFirstName
            End If
            If FilterLastName <> "" Then
                cmd.Parameters.Add(New SqlParameter("@FilterLastName", SqlDbType.NVarChar)).Value = FilterLastName
            End If
            If FilterUserName <> "" Then
                cmd.Parameters.Add(New SqlParameter("@FilterUserName", SqlDbType.NVarChar)).Value = FilterUserName
            End If
            ' Both flags are sent only when True, so passing False is the same as omitting them
            ' and the procedure never receives an explicit False for either.
            If ActiveUsers Then cmd.Parameters.Add(New SqlParameter("@ActiveUsers", SqlDbType.Bit)).Value = ActiveUsers
            If DisableUsers Then cmd.Parameters.Add(New SqlParameter("@DisableUsers", SqlDbType.Bit)).Value = DisableUsers
            ' Reread from configuration on every call, falling back to "1" when the key is absent;
            ' the value lands in the inherited _PropertyID field.
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' Only values above 1 are sent. For example, a configured "3" sends @PropertyID = 3,
            ' while "1" or a missing key sends nothing and the procedure's default applies.
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            If ReturnAllUsers Then
                cmd.Parameters.Add(New SqlParameter("@ReturnAllUsers", SqlDbType.Bit)).Value = ReturnAllUsers
            End If

            ' If both conn_string and conn are supplied, conn is ignored.
            If Not String.IsNullOrEmpty(conn_string) Then
                Return GetListFromCommand(Of BRAMEVEX_Objects.User)(cmd, conn_string)
            Else
                If conn IsNot Nothing Then cmd.Connection = conn
                Return GetListFromCommand(Of BRAMEVEX_Objects.User)(cmd)
            End If
        Catch ex As Exception
            ' The error is logged and then rethrown, so the caller still receives the original
            ' exception.
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveUsers"), ex)
            RetrieveUsers = Nothing
            Throw
        Finally
            ' Disposal runs on success and failure alike, after GetListFromCommand has already
            ' produced the list.
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

    End Function

    Public Function RetrieveUserByUsername(ByVal Username As String, _
                                  Optional ByVal conn_string As String = "", _
                                  Optional ByVal conn As SqlConnection = Nothing) As User

        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("syst.RetrieveUserByUsername")
            cmd.CommandType = CommandType.StoredProcedure

            If Username <> "" Then
                cmd.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = Username
            End If

            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            If Not String.IsNullOrEmpty(conn_string) Then
                Return GetItemFromCommand(Of User)(cmd, conn_string)
            Else
                If conn IsNot Nothing Then cmd.Connection = conn
                Return GetItemFromCommand(Of User)(cmd)
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveUserByUsername"), ex)
            RetrieveUserByUsername = Nothing
            Throw
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds one user by loading the list through RetrieveUsers and filtering in memory.
    ''' FirstOrDefault yields Nothing when no user matches the given ID.
    ''' </summary>
    Public Function RetrieveUserByUserId(ByVal UserId As String, _
                                  Optional ByVal conn_string As String = "") As User

        Try

            ' With UserID -1 and every flag False, only @PropertyID (when configured above 1)
            ' reaches the procedure. The full default result set is therefore loaded before
            ' filtering, so the cost grows with the number of users.
            Dim users As List(Of User) = RetrieveUsers(-1, "", "", "", False, False, conn_string, Nothing, False)

            Dim thisuser = From usr In users
                          Where usr.UserID = UserId
                          Select usr

            ' If several rows share the ID, the first in the order the procedure returned wins.
            Return thisuser.FirstOrDefault

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveUserByUserId"), ex)
            RetrieveUserByUserId = Nothing
            Throw
        End Try

    End Function

    Public Function AddUpdateOrDeleteUser(ByRef User As User, _
                                          ByVal Action As Integer, _
                                          ByVal UpdatePassword As Integer, _
                                          ByVal PasswordExpirationDays As Integer, _
                                          Optional ByVal AdditionalUserPermissions As Dictionary(Of Integer, Enums.AccessLevel) = Nothing, _
                                          Optional ByVal AdditionalUserReports As Dictionary(Of Long, Enums.AccessLevel) = Nothing, _
                                          Optional ByRef errorNumber As Integer = 0, _
                                          Optional ByRef errorMessage As String = "", _
                                          Optional ByVal AdditionalUserDiscounts As Dictionary(Of Long, Enums.AccessLevel) = Nothing,
                                          Optional ByVal AdditionalUserRates As Dictionary(Of Long, Enums.AccessLevel) = Nothing,
                                          Optional ByVal AdditionalUserDiscountReasons As Dictionary(Of Long, Enums.AccessLevel) = Nothing,
                                          Optional ByVal AdditionalUserAccessApplications As Dictionary(Of Long, Enums.AccessLevel) = Nothing,
                                          Optional ByVal AdditionalUserAccessReports As Dictionary(Of Long, Enums.AccessLevel) = Nothing,
                                          Optional ByVal ConnectionString As String = "") As Boolean

        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try

            cmd = New SqlCommand("syst.AddUpdateOrDeleteUser")
            cmd.CommandType = CommandType.StoredProcedure

            ' @UserID is added for every action, so User must not be Nothing.
            cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = User.UserID
            ' A connection built here replaces whatever the inherited helper would use; a
            ' whitespace-only string counts as absent.
            If Not String.IsNullOrWhiteSpace(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)

            ' For action 3 this whole block is skipped, so the procedure receives only @UserID,
            ' @PropertyID when configured, @Action and the two outputs.
            If Action <> 3 Then 'When action is <>3 Delete pass all parameters

                If Not String.IsNullOrEmpty(UpdatePassword) Then
                    cmd.Parameters.Add(New SqlParameter("@UpdatePassword", SqlDbType.Bit)).Value = UpdatePassword
                    cmd.Parameters.Add(New SqlParameter("@PasswordExpirationDays", SqlDbType.Int)).Value = PasswordExpirationDays
                End If

                ' A profile ID of 0 means "not set": no parameter is added, so the procedure
                ' default applies.
                If User.UserProfileID <> 0 Then
                    cmd.Parameters.Add(New SqlParameter("@UserProfileID", SqlDbType.Int)).Value = User.UserProfileID
                End If
                ' @EmployeeID is always added. When EmployeeID is 0 its Value is Nothing, which
                ' tells SqlClient to use the procedure's default rather than sending SQL NULL.
                If User.EmployeeID <> 0 Then
                    cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = User.EmployeeID
                Else
                    cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = Nothing
                End If
                ' Text fields are sent only when non-empty, so this method cannot set a name or
                ' address to an empty string; an empty value leaves the procedure's default in
                ' play.
                If Not String.IsNullOrEmpty(User.FirstName) Then
                    cmd.Parameters.Add(New SqlParameter("@FirstName", SqlDbType.NVarChar)).Value = User.FirstName
                End If
                If Not String.IsNullOrEmpty(User.LastName) Then
                    cmd.Parameters.Add(New SqlParameter("@LastName", SqlDbType.NVarChar)).Value = User.LastName
                End If
                If Not String.IsNullOrEmpty(User.Username) Then
                    cmd.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = User.Username
                End If
                ' @Password is always sent as SQL NULL; the value in User.PWD travels separately
                ' as @PWD when present.
                cmd.Parameters.Add(New SqlParameter("@Password", SqlDbType.NVarChar)).Value = DBNull.Value
                If Not String.IsNullOrEmpty(User.PWD) Then
                    cmd.Parameters.Add(New SqlParameter("@PWD", SqlDbType.NVarChar)).Value = User.PWD
                End If

                ' Each dictionary becomes a table-valued parameter. Nothing omits the parameter
                ' entirely, while an empty dictionary still sends a table with zero rows.
                If AdditionalUserPermissions IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@PermissionsList", SqlDbType.Structured)).Value = CreatePermissionsTable(AdditionalUserPermissions)
                End If

                If AdditionalUserReports IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@ReportsList", SqlDbType.Structured)).Value = CreateReportsTable(AdditionalUserReports)
                End If

                ' The discount, reason, rate, application and report-access lists all go through
                ' CreateReportsTable, so they share its iKey/iValue layout and its Int32 key
                ' range.
                If AdditionalUserDiscounts IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@DiscountsList", SqlDbType.Structured)).Value = CreateReportsTable(AdditionalUserDiscounts)
                End If
                If AdditionalUserDiscountReasons IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@DiscountReasonsList", SqlDbType.Structured)).Value = CreateReportsTable(AdditionalUserDiscountReasons)
                End If
                If AdditionalUserRates IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@RatesList", SqlDbType.Structured)).Value = CreateReportsTable(AdditionalUserRates)
                End If
                If AdditionalUserAccessApplications IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@UserAccessApplicationList", SqlDbType.Structured)).Value = CreateReportsTable(AdditionalUserAccessApplications)
                End If
                If AdditionalUserAccessReports IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@UserAccessReportList", SqlDbType.Structured)).Value = CreateReportsTable(AdditionalUserAccessReports)
                End If
                If Not String.IsNullOrEmpty(User.DomainAccount) Then
                    cmd.Parameters.Add(New SqlParameter("@DomainAccount", SqlDbType.NVarChar)).Value = User.DomainAccount
                End If
                ' Action 2 takes the audit name from LastUpdateBy; every other action reaching
                ' here, including 1, uses CreatedBy. If the chosen field is empty, no
                ' @UserNameAction is sent.
                If Action <> 2 Then
                    If Not String.IsNullOrEmpty(User.CreatedBy) Then
                        cmd.Parameters.Add(New SqlParameter("@UserNameAction", SqlDbType.NVarChar)).Value = User.CreatedBy
                    End If
                Else
                    If Not String.IsNullOrEmpty(User.LastUpdateBy) Then
                        cmd.Parameters.Add(New SqlParameter("@UserNameAction", SqlDbType.NVarChar)).Value = User.LastUpdateBy
                    End If
                End If

                If Not String.IsNullOrEmpty(User.EmailAddress) Then
                    cmd.Parameters.Add(New SqlParameter("@EmailAddress", SqlDbType.NVarChar)).Value = User.EmailAddress
                End If

                If Not String.IsNullOrEmpty(User.PhoneNumber) Then
                    cmd.Parameters.Add(New SqlParameter("@PhoneNumber", SqlDbType.NVarChar)).Value = User.PhoneNumber
                End If

                If Not String.IsNullOrEmpty(User.Address1) Then
                    cmd.Parameters.Add(New SqlParameter("@Address1", SqlDbType.NVarChar)).Value = User.Address1
                End If

                If Not String.IsNullOrEmpty(User.Address2) Then
                    cmd.Parameters.Add(New SqlParameter("@Address2", SqlDbType.NVarChar)).Value = User.Address2
                End If

                If Not String.IsNullOrEmpty(User.Address3) Then
                    cmd.Parameters.Add(New SqlParameter("@Address3", SqlDbType.NVarChar)).Value = User.Address3
                End If

                If Not String.IsNullOrEmpty(User.Status) Then
                    cmd.Parameters.Add(New SqlParameter("@Status", SqlDbType.NVarChar)).Value = User.Status
                End If


                ' LogonAttempts is always sent, including a value of 0.
                cmd.Parameters.Add(New SqlParameter("@LogonAttempts", SqlDbType.Int)).Value = User.LogonAttempts

            End If

            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' @RowCount and @Identity are outputs filled by the procedure and read from cmd only
            ' after the call returns.
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            ' The first table is expected to hold one status row with ErrorNumber, ErrorSeverity,
            ' ErrorState, ErrorProcedure, ErrorLine and ErrorMessage columns; output parameters
            ' are available once that result set has been consumed.
            ds = GetDataSetFromCommand(cmd)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' Written to the caller's ByRef variable before it is tested, so the
                        ' caller sees the procedure's error number even when the method returns
                        ' False.
                        errorNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If errorNumber = 0 Then

                            ' A @RowCount of 0 means the call ran without error but touched no
                            ' row; that case returns False and logs a warning.
                            If cmd.Parameters.Contains("@RowCount") Then
                                If cmd.Parameters("@RowCount").Value > 0 Then

                                    AddUpdateOrDeleteUser = True

                                    ' Only action 1 reads @Identity. For example, an insert whose
                                    ' @Identity comes back as 42 leaves User.UserID = 42 on the
                                    ' caller's object.
                                    If Action = 1 Then
                                        If cmd.Parameters.Contains("@Identity") Then
                                            User.UserID = cmd.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteUser = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If

                        Else

                            AddUpdateOrDeleteUser = False

                            ' The whole status row is folded into one log message, which the
                            ' checks below then search for known text.
                            Dim Message As String = String.Format("An error ocurred on method {0}, UserDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteUser", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage")))
                            _log.Error(Message)

                            ' Known procedure messages map to fixed errorMessage codes for the
                            ' caller. The checks run in order, so a later match overwrites an
                            ' earlier one; unmatched errors leave errorMessage as it was. For
                            ' example, a message containing "Employee Already assigned" yields
                            ' errorMessage = "Employee Already assigned".
                            If Message.Contains("Cannot insert duplicate key row in object 'syst.Users' with unique index 'IX_Users'.") Then
                                errorMessage = "Duplicate Email"
                            End If

                            If Message.Contains("User Already created current status disable") Then
                                errorMessage = "Duplicate Email User Status Disable"
                            End If

                            If Message.Contains("Employee Already assigned") Then
                                errorMessage = "Employee Already assigned"
                            End If

                        End If

                    Else
                        ' A missing status row, table or DataSet each logs its own error and
                        ' returns False without throwing.
                        AddUpdateOrDeleteUser = False
                        _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteUser"))
                    End If
                Else
                    AddUpdateOrDeleteUser = False
                    _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteUser"))
                End If
            Else
                AddUpdateOrDeleteUser = False
                _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS variable is nothing", "AddUpdateOrDeleteUser"))
            End If

        Catch ex As Exception
            ' Exceptions from building or running the command are logged and rethrown, unlike the
            ' status-row failures above, which only return False.
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "AddUpdateOrDeleteUser"), ex)
            AddUpdateOrDeleteUser = False
            Throw
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
            ' The DataSet is disposed only after errorNumber and the output parameters have been
            ' read.
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

    End Function

    '<stp/>syst.AddUserFailedAttempts
    Public Function AddUserFailedAttempt(ByRef UserID As Integer,
                                          ByVal Username As String,
                                          ByVal Reason As String
                                          ) As Boolean
        ' Records a failed logon attempt through syst.AddUserFailedAttempts. Success needs
        ' ErrorNumber 0 and a positive @RowCount, the same tests as AddUpdateOrDeleteUser, but no
        ' error code or message is passed back to the caller.
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try

            cmd = New SqlCommand("syst.AddUserFailedAttempts")
            cmd.CommandType = CommandType.StoredProcedure

            ' Each value passes through DBHelper's CheckSqlInt or CheckSqlString before being
            ' assigned. UserID is ByRef but is not changed here.
            cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(UserID)
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Username)
            cmd.Parameters.Add(New SqlParameter("@Reason", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Reason)
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output


            ds = GetDataSetFromCommand(cmd)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' errorNumber is local in this method, so the caller learns only the
                        ' Boolean result and the details go to the log.
                        Dim errorNumber As Integer = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If errorNumber = 0 Then

                            If cmd.Parameters.Contains("@RowCount") Then
                                If cmd.Parameters("@RowCount").Value > 0 Then

                                    AddUserFailedAttempt = True
                                Else
                                    AddUserFailedAttempt = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If

                        Else

                            AddUserFailedAttempt = False

                            Dim Message As String = String.Format("An error ocurred on method {0}, UserDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteUser", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage")))
                            _log.Error(Message)


                        End If

                    Else
                        AddUserFailedAttempt = False
                        _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteUser"))
                    End If
                Else
                    AddUserFailedAttempt = False
                    _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteUser"))
                End If
            Else
                AddUserFailedAttempt = False
                _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS variable is nothing", "AddUpdateOrDeleteUser"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "AddUpdateOrDeleteUser"), ex)
            AddUserFailedAttempt = False
            Throw
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Turns an Integer-keyed access dictionary into a two-column table for a table-valued
    ''' parameter. A structured parameter maps DataTable columns by position, so iKey then iValue
    ''' must follow the order of the procedure's table type. Each entry becomes one row; an entry
    ''' with key 5 gives iKey 5 and iValue set to that AccessLevel's numeric value.
    ''' </summary>
    Private Function CreatePermissionsTable(ByVal PermissionsDictionary As Dictionary(Of Integer, Enums.AccessLevel)) As DataTable

        Dim t As DataTable = New DataTable("temp")
        Dim c1 As DataColumn = New DataColumn("iKey", Type.GetType("System.Int32"))
        Dim c2 As DataColumn = New DataColumn("iValue", Type.GetType("System.Int32"))
        t.Columns.Add(c1)
        t.Columns.Add(c2)
        ' Dictionary keys are unique, so no two rows share an iKey.
        For Each key As Integer In PermissionsDictionary.Keys
            Dim o(1) As Object
            o(0) = key
            o(1) = PermissionsDictionary(key)
            t.Rows.Add(o)
        Next

        Return t

    End Function

    ''' <summary>
    ''' Same layout for Long-keyed dictionaries. The Integer loop variable narrows each key to
    ''' Int32, so every key must fit in that range or the conversion raises OverflowException.
    ''' </summary>
    Private Function CreateReportsTable(ByVal PermissionsDictionary As Dictionary(Of Long, Enums.AccessLevel)) As DataTable

        Dim t As DataTable = New DataTable("temp")
        Dim c1 As DataColumn = New DataColumn("iKey", Type.GetType("System.Int32"))
        Dim c2 As DataColumn = New DataColumn("iValue", Type.GetType("System.Int32"))
        t.Columns.Add(c1)
        t.Columns.Add(c2)
        For Each key As Integer In PermissionsDictionary.Keys
            Dim o(1) As Object
            o(0) = key
            ' The Integer key widens back to Long for the lookup, so it finds the original entry.
            o(1) = PermissionsDictionary(key)
            t.Rows.Add(o)
        Next

        Return t

    End Function
    ''' <summary>
    ''' Asks syst.CheckAccessByUserID whether a user may use a discount, reading the first column of
    ''' the first row as a Boolean. The result stays False when no row comes back. Exceptions are
    ''' logged but not rethrown, so callers cannot tell an error from a denial.
    ''' </summary>
    Public Function CheckDiscountByUserId(ByRef UserId As Integer, ByVal DiscountID As Integer, Optional ByVal ConnectionString As String = "") As Boolean
        CheckDiscountByUserId = False

        '<stp/>syst.CheckAccessByUserID

        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            ' The same procedure serves all three Check methods; which of @DiscountID,
            ' @PermissionID or @RateID is sent selects what gets checked.
            cmd = New SqlCommand("[syst].[CheckAccessByUserID]")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserId
            cmd.Parameters.Add(New SqlParameter("@DiscountID", SqlDbType.Int)).Value = DiscountID
            If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)
            ds = GetDataSetFromCommand(cmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The cell is converted implicitly to Boolean, so a bit value of 1 gives
                        ' True.
                        CheckDiscountByUserId = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "CheckDiscountByUserId"), ex)
            CheckDiscountByUserId = False
        Finally
            ' Each cleanup step is guarded against Nothing, because a failure before the command
            ' or DataSet existed leaves that variable unset.
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then ds.Dispose()
            ds = Nothing
        End Try
    End Function

    Public Function CheckPermissionByUserId(ByRef UserId As Integer, ByVal PermissionID As Integer, Optional ByVal ConnectionString As String = "") As Boolean
        CheckPermissionByUserId = False

        '<stp/>syst.CheckAccessByUserID

        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("[syst].[CheckAccessByUserID]")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserId
            cmd.Parameters.Add(New SqlParameter("@PermissionID", SqlDbType.Int)).Value = PermissionID
            If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)
            ds = GetDataSetFromCommand(cmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        CheckPermissionByUserId = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "CheckDiscountByUserId"), ex)
            CheckPermissionByUserId = False
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then ds.Dispose()
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rate counterpart of the other Check methods. It takes no connection string and leaves
    ''' cmd.Connection unset, so the connection used depends on GetDataSetFromCommand.
    ''' </summary>
    Public Function CheckRateByUserId(ByRef UserId As Integer, ByVal RateID As Integer) As Boolean
        CheckRateByUserId = False

        '<stp/>syst.CheckAccessByUserID

        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("[syst].[CheckAccessByUserID]")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserId
            cmd.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = RateID
            ds = GetDataSetFromCommand(cmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        CheckRateByUserId = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "CheckRateByUserId"), ex)
            CheckRateByUserId = False
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then ds.Dispose()
            ds = Nothing
        End Try
    End Function

End Class
End Namespace
