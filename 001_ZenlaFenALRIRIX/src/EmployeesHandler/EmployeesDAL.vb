' Reads and writes employee records through stored procedures, building one SqlCommand per method
' and passing it to inherited helpers that return a typed list, a single item, a scalar or a
' DataSet. Most methods add only the parameters that carry a value, tag the command with a
' property ID read from configuration, run it, and dispose the command in a Finally block. The
' property ID is written to the shared _PropertyID field on each call that reads it, so the field
' holds the value from the most recent such call. The list and table readers log a failure and
' return Nothing. The single-employee lookups, the number check and the write method log and
' rethrow. The session-key and count readers log and return 0 or -1.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Reflection
Imports CommonUtilities.Enums

Namespace EmployeesHandler
    ''' <summary>
    ''' The untyped GetListFromCommand calls in this class produce the List(Of Employee) results
    ''' these methods hand back.
    ''' </summary>
    Public Class EmployeesDAL
        Inherits GenericDALv2(Of Employee)
        ''' <summary>
        ''' Returns employees from prk.RetrieveEmployees with no filter beyond the optional property
        ''' ID. On any failure, including a non-numeric PropertyID setting, it logs and returns
        ''' Nothing rather than an empty list, so callers must test for Nothing.
        ''' </summary>
        Public Function RetrieveEmployees(Optional ByVal ConnectionString As String = "") As List(Of Employee)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployees")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                ' CInt throws on non-numeric configuration text, and the Catch below turns that
                ' into a Nothing result.
                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                ' @PropertyID is sent only for values above 1. With 1, 0 or a negative setting,
                ' the procedure is called without it. For example, a setting of "3" adds
                ' @PropertyID = 3, while "1" adds nothing.
                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ' Only a non-empty connection string gets its own SqlConnection. Otherwise
                ' cmd.Connection is still Nothing when the command reaches GetListFromCommand.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                ' The Finally runs after the return expression has been evaluated, so the command
                ' is disposed only once the helper has finished with it.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function RetrieveEmployeesByEmployeeType(ByVal EmployeeTypeID As Integer) As List(Of Employee)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployeesByEmployeeType")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                If Not EmployeeTypeID = -1 Then
                    cmd.Parameters.Add("@EmployeeTypeID", SqlDbType.Int).Value = EmployeeTypeID
                End If

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs the same query as the parameterless RetrieveEmployees but returns the first
        ''' DataTable of the result set. An empty result yields an empty table. If no DataSet comes
        ''' back, Tables(0) throws and the method returns Nothing.
        ''' </summary>
        Public Function RetrieveEmployeesDT() As DataTable
            Dim cmd As SqlCommand = Nothing
            Dim dtEmployee As DataTable

            Try
                cmd = New SqlCommand("prk.RetrieveEmployees")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                dtEmployee = GetDataSetFromCommand(cmd).Tables(0)
                Return dtEmployee
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function RetrieveEmployees(ByVal LastName As String, ByVal FirstName As String, ByVal EmployeeNumber As String, ByVal EmployeeTypeID As Integer, ByVal ShiftID As Integer, ByVal Title As String, ByVal PrimaryPhone As String, ByVal PageNumber As Integer, ByVal PageSize As Integer, ByVal SortFields As String, ByVal SortOrder As String, ByRef RecordCount As Integer, Optional Deleted As EmployeeSearchStatus = EmployeeSearchStatus.NotDeleted, Optional Available As Boolean = False) As DataTable
            Dim cmd As SqlCommand = Nothing
            Dim dtEmployee As DataTable
            Dim dsEmployeeRetrieved As DataSet

            Try
                If dtEmployee IsNot Nothing Then
                    dtEmployee.Dispose()
                    dtEmployee = Nothing
                End If
                cmd = New SqlCommand("prk.RetrieveEmployees")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                If Not String.IsNullOrEmpty(FirstName) Then
                    cmd.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName
                End If

                If Not String.IsNullOrEmpty(LastName) Then
                    cmd.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
                End If

                If Not String.IsNullOrEmpty(EmployeeNumber) Then
                    cmd.Parameters.Add("@EmployeeNumber", SqlDbType.NVarChar).Value = EmployeeNumber
                End If

                ' Using > -1 keeps 0 as a real filter value, while any negative ID means no filter
                ' on type. ShiftID below follows the same rule.
                If EmployeeTypeID > -1 Then
                    cmd.Parameters.Add("@EmployeeTypeID", SqlDbType.Int).Value = EmployeeTypeID
                End If

                If ShiftID > -1 Then
                    cmd.Parameters.Add("@ShiftID", SqlDbType.Int).Value = ShiftID
                End If

                If Not String.IsNullOrEmpty(Title) Then
                    cmd.Parameters.Add("@Title", SqlDbType.NVarChar).Value = Title
                End If

                If Not String.IsNullOrEmpty(PrimaryPhone) Then
                    cmd.Parameters.Add("@PrimaryPhone", SqlDbType.NVarChar).Value = PrimaryPhone
                End If

                ' Deleted chooses the @Deleted value: Both sends DBNull, Deleted sends True, and
                ' NotDeleted, the default, sends False. Any other enum value adds no @Deleted
                ' parameter at all.
                Select Case Deleted
                    Case EmployeeSearchStatus.Both
                        cmd.Parameters.Add("@Deleted", SqlDbType.Bit).Value = DBNull.Value
                    Case EmployeeSearchStatus.Deleted
                        cmd.Parameters.Add("@Deleted", SqlDbType.Bit).Value = True
                    Case EmployeeSearchStatus.NotDeleted
                        cmd.Parameters.Add("@Deleted", SqlDbType.Bit).Value = False
                End Select

                ' When Available is False, no @Available parameter is sent, so the default call
                ' applies no availability filter.
                If Available Then
                    cmd.Parameters.Add("@Available", SqlDbType.Bit).Value = Available
                End If

                ' The output parameter must be declared before execution so the procedure can fill
                ' it. Its value is read back only after GetDataSetFromCommand returns.
                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                dsEmployeeRetrieved = GetDataSetFromCommand(cmd)
                If dsEmployeeRetrieved IsNot Nothing Then
                    If dsEmployeeRetrieved.Tables.Count > 0 Then
                        If dsEmployeeRetrieved.Tables(0).Rows.Count > 0 Then
                            ' Copy moves the rows into a standalone table that no longer depends
                            ' on dsEmployeeRetrieved. A table with zero rows is not copied, which
                            ' leaves dtEmployee as Nothing.
                            dtEmployee = dsEmployeeRetrieved.Tables(0).Copy
                        End If
                    End If
                End If
                ' RecordCount is ByRef and is assigned only when the output value is not DBNull.
                ' If the procedure leaves @pRecordCount as DBNull, a RecordCount of 5 passed in
                ' stays 5.
                If Not IsDBNull(cmd.Parameters("@pRecordCount").Value) Then
                    RecordCount = CInt(cmd.Parameters("@pRecordCount").Value)
                End If
                Return dtEmployee
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                If dtEmployee IsNot Nothing Then
                    dtEmployee.Dispose()
                    dtEmployee = Nothing
                End If
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Sends the field name and value as NVarChar parameters and leaves it to
        ''' prk.RetrieveEmployeesByFilter to decide how they are applied. Both are added on every
        ''' call, with no emptiness check.
        ''' </summary>
        Public Function RetrieveEmployeesByFilter(ByVal FilterField As String, ByVal FilterValue As String) As List(Of Employee)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployeesByFilter")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@FilterField", SqlDbType.NVarChar)).Value = FilterField
                cmd.Parameters.Add(New SqlParameter("@FilterValue", SqlDbType.NVarChar)).Value = FilterValue

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Loads one employee by ID through the same prk.RetrieveEmployees procedure the list
        ''' readers use. A caller-supplied connection is reused; otherwise a new SqlConnection is
        ''' built from ConnectionString. Unlike the list readers, failures are logged and rethrown.
        ''' </summary>
        Public Function RetrieveEmployee(ByVal EmployeeID As Integer, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal ConnectionString As String = "") As Employee
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployees")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID

                If (conn Is Nothing) Then
                    conn = New SqlConnection(ConnectionString)
                End If

                ' The connection is attached before the property ID is added. The order does not
                ' matter, because nothing executes until GetItemFromCommand runs.
                cmd.Connection = conn

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                Return GetItemFromCommand(Of Employee)(cmd)
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Looks up one employee by number through the val-schema procedure, which is a different
        ''' procedure from the prk one used by RetrieveEmployeeByNumber. An empty ConnectionString
        ''' selects the helper overload that takes no connection string. Exceptions are logged and
        ''' rethrown.
        ''' </summary>
        Public Function LookupEmployeeByEmployeeNumber(ByVal EmployeeNumber As String, Optional ByVal ConnectionString As String = "") As Employee
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.LookupEmployeeByEmployeeNumber")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                cmd.Parameters.Add(New SqlParameter("@EmployeeNumber", SqlDbType.NVarChar)).Value = EmployeeNumber
                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    Return GetItemFromCommand(Of Employee)(cmd, ConnectionString)
                Else
                    Return GetItemFromCommand(Of Employee)(cmd)
                End If
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteEmployee(ByVal Employee As Employee, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
            Dim ret As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Try
                cmd = New SqlCommand("prk.AddUpdateOrDeleteEmployees")
                cmd.CommandType = CommandType.StoredProcedure

                ' @EmployeeID is sent for every action, including a create, where it carries
                ' whatever ID the object already holds.
                cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = Employee.EmployeeID
                ' Delete and DeletePhysically need only the ID, so every field parameter, and
                ' @PropertyID too, is skipped for them. Any other Action value, including unknown
                ' ones, sends the full field set.
                If Action <> Enums.ABCAction.Delete And Action <> Enums.ABCAction.DeletePhysically Then

                    ' Empty or Nothing strings are omitted rather than sent, so this method never
                    ' passes an empty string for any of these columns.
                    If Not String.IsNullOrEmpty(Employee.EmployeeNumber) Then
                        cmd.Parameters.Add(New SqlParameter("@EmployeeNumber", SqlDbType.NVarChar)).Value =
                            Employee.EmployeeNumber
                    End If
                    If Not String.IsNullOrEmpty(Employee.FirstName) Then
                        cmd.Parameters.Add(New SqlParameter("@FirstName", SqlDbType.NVarChar)).Value =
                            Employee.FirstName
                    End If
                    If Not String.IsNullOrEmpty(Employee.LastName) Then
                        cmd.Parameters.Add(New SqlParameter("@LastName", SqlDbType.NVarChar)).Value =
                            Employee.LastName
                    End If

                    If Not String.IsNullOrEmpty(Employee.Title) Then
                        cmd.Parameters.Add(New SqlParameter("@Title", SqlDbType.NVarChar)).Value =
                            Employee.Title
                    End If
                    If Not String.IsNullOrEmpty(Employee.PrimaryPhone) Then
                        cmd.Parameters.Add(New SqlParameter("@PrimaryPhone", SqlDbType.NVarChar)).Value =
                            Employee.PrimaryPhone
                    End If

                    If Not String.IsNullOrEmpty(Employee.SecondaryPhone) Then
                        cmd.Parameters.Add(New SqlParameter("@SecondaryPhone", SqlDbType.NVarChar)).Value =
                                           Employee.SecondaryPhone
                    End If
                    If Not String.IsNullOrEmpty(Employee.Email) Then
                        cmd.Parameters.Add(New SqlParameter("@Email", SqlDbType.NVarChar)).Value =
                            Employee.Email
                    End If
                    If Not String.IsNullOrEmpty(Employee.AddressLine1) Then
                        cmd.Parameters.Add(New SqlParameter("@AddressLine1", SqlDbType.NVarChar)).Value =
                            Employee.AddressLine1
                    End If
                    If Not String.IsNullOrEmpty(Employee.AddressLine2) Then
                        cmd.Parameters.Add(New SqlParameter("@AddressLine2", SqlDbType.NVarChar)).Value =
                            Employee.AddressLine2
                    End If
                    If Not String.IsNullOrEmpty(Employee.City) Then
                        cmd.Parameters.Add(New SqlParameter("@City", SqlDbType.NVarChar)).Value =
                            Employee.City
                    End If
                    If Not String.IsNullOrEmpty(Employee.StateAbbrev) Then
                        cmd.Parameters.Add(New SqlParameter("@StateAbbrev", SqlDbType.NVarChar)).Value =
                            Employee.StateAbbrev
                    End If
                    If Not String.IsNullOrEmpty(Employee.PostalCode) Then
                        cmd.Parameters.Add(New SqlParameter("@PostalCode", SqlDbType.NVarChar)).Value =
                            Employee.PostalCode
                    End If
                    If Not String.IsNullOrEmpty(Employee.PictureFilePath) Then
                        cmd.Parameters.Add(New SqlParameter("@PictureFilePath", SqlDbType.NVarChar)).Value =
                            Employee.PictureFilePath
                    End If

                    If Not String.IsNullOrEmpty(Employee.EmployeeTypeID) Then
                        cmd.Parameters.Add(New SqlParameter("@EmployeeTypeID", SqlDbType.Int)).Value =
                            Employee.EmployeeTypeID
                    End If

                    If Not String.IsNullOrEmpty(Employee.ShiftID) Then
                        cmd.Parameters.Add(New SqlParameter("@ShiftID", SqlDbType.Int)).Value =
                            Employee.ShiftID
                    End If

                    ' A date whose MMddyyyy text is "01010001" is the default Date value, 1
                    ' January of year 1, which SmallDateTime cannot store. An unset start date is
                    ' therefore left out instead of being sent.
                    If Not String.IsNullOrEmpty(Employee.StartDate) AndAlso Employee.StartDate.ToString("MMddyyyy") <> "01010001" Then
                        cmd.Parameters.Add(New SqlParameter("@StartDate", SqlDbType.SmallDateTime)).Value =
                            Employee.StartDate
                    End If

                    ' EndDate gets the same default-date check as StartDate, written as a nested
                    ' If, and any other end date is sent.
                    If Not String.IsNullOrEmpty(Employee.EndDate) Then
                        If Not Employee.EndDate.ToString("MMddyyyy") = "01010001" Then
                            cmd.Parameters.Add(New SqlParameter("@EndDate", SqlDbType.SmallDateTime)).Value =
                                Employee.EndDate
                        End If
                    End If

                    If Not String.IsNullOrEmpty(Employee.IsAvailable) Then
                        If Employee.IsAvailable Then
                            cmd.Parameters.Add(New SqlParameter("@IsAvailable", SqlDbType.Bit)).Value = 1
                        Else
                            cmd.Parameters.Add(New SqlParameter("@IsAvailable", SqlDbType.Bit)).Value = 0
                        End If
                    End If

                    ' @Delete is sent on every create or update as 1 or 0 from the Delete flag. It
                    ' is separate from the delete Actions, which never send it.
                    If Employee.Delete Then
                        cmd.Parameters.Add(New SqlParameter("@Delete", SqlDbType.Bit)).Value = 1
                    Else
                        cmd.Parameters.Add(New SqlParameter("@Delete", SqlDbType.Bit)).Value = 0
                    End If

                    ' A UserID of 0 or below is treated as unset and leaves @UserID out.
                    If Not Employee.UserID <= 0 Then
                        cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = Employee.UserID
                    End If

                    ' Every non-delete action except Update stamps @CreationDateTime. Now is the
                    ' local time of the machine running this code, not the database server's
                    ' clock.
                    If Action <> Enums.ABCAction.Update Then
                        cmd.Parameters.Add(New SqlParameter("@CreationDateTime", SqlDbType.DateTime)).Value =
                            Now
                    End If

                    _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                    If (_PropertyID > 1) Then
                        cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If

                End If

                ' @Action and the two output parameters are added for every action, so the outcome
                ' checks below can rely on them.
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' The procedure is expected to return a status row with ErrorNumber,
                ' ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and ErrorMessage columns.
                ' @RowCount and @Identity are read from the command after execution.
                DS = GetDataSetFromCommand(cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            Dim iError As Integer
                            ' CInt throws if ErrorNumber is DBNull or the column is absent, and
                            ' the Catch logs and rethrows that exception.
                            iError = CInt(DS.Tables(0).Rows(0).Item("ErrorNumber"))
                            If iError = 0 Then
                                ' @RowCount was added above, so this check passes and the decision
                                ' rests on its value. A row count of 1 gives True, while 0 gives
                                ' False with a warning.
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        ret = True

                                        ' Only a Create copies @Identity back; an update keeps the
                                        ' ID the caller supplied.
                                        If Action = Enums.ABCAction.Create Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                Employee.EmployeeID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        ret = False
                                        _log.Warn(
                                            $"Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                ret = False
                                ' ErrorId is ByRef, so the caller sees the procedure's error
                                ' number. On success it keeps whatever value the caller passed in.
                                ErrorId = iError
                                _log.Error(
                                    $"An error ocurred on method {MethodInfo.GetCurrentMethod.Name}, EmployeesDAL. ErrorNumer:{DS.Tables(0).Rows(0).Item("ErrorNumber")}, Severity:{DS.Tables(0).Rows(0).Item("ErrorSeverity")}, State:{DS.Tables(0).Rows(0).Item("ErrorState")}, Procedure:{DS.Tables(0).Rows(0).Item("ErrorProcedure")}, Line:{DS.Tables(0).Rows(0).Item("ErrorLine")}, Message:{DS.Tables(0).Rows(0).Item("ErrorMessage")} ")
                            End If
                        Else
                            ret = False
                            _log.Error(
                                $"An error ocurred on method {MethodInfo.GetCurrentMethod.Name}, EmployeesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                        End If
                    Else
                        ret = False
                        _log.Error(
                            $"An error ocurred on method {MethodInfo.GetCurrentMethod.Name}, EmployeesDAL. DS.Tables = 0, expecting > 0 ")
                    End If
                Else
                    ret = False
                    _log.Error(
                        $"An error ocurred on method {MethodInfo.GetCurrentMethod.Name}, EmployeesDAL. DS variable is nothing")
                End If

                Return ret
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                ret = False
                ' Unlike the list readers, a failed write is rethrown with its original stack
                ' after logging.
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                ' DS is disposed only here, after the status row and the output parameters have
                ' already been read.
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Reads from prk.RetrieveAvailableEmployees with only the optional property ID and returns
        ''' Nothing on failure.
        ''' </summary>
        Public Function RetrieveAvailableEmployees() As List(Of Employee)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveAvailableEmployees")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Has the same shape as the parameterless RetrieveEmployees, including the optional own
        ''' connection, but calls prk.RetrieveEmployeesClockedIn.
        ''' </summary>
        Public Function RetrieveClockedInEmployees(Optional ByVal ConnectionString As String = "") As List(Of Employee)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployeesClockedIn")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns a trimmed list of Employees just to
        ''' allow searching.
        ''' </summary>
        ''' <returns>List(of EmployeeForSearch)</returns>
        Public Function RetrieveEmployeesForSearch(Optional ByVal ConnectionString As String = "") As List(Of EmployeeForSearch)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveAvailableOrAllEmployees")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ' @ForSearch = 1 is sent on every call. The generic overload then maps the rows to
                ' EmployeeForSearch instead of Employee.
                cmd.Parameters.Add(New SqlParameter("@ForSearch", SqlDbType.Bit)).Value = 1
                Return GetListFromCommand(Of EmployeeForSearch)(cmd)

            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function RetrieveEmployeeIDBySessionKey(ByVal SessionID As String, Optional ByVal ApplicationID As Integer = Nothing) As Integer
            Dim ret As Integer = 0
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.RetrieveEmployeeIDBySessionKey")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@SessionKey", SqlDbType.NVarChar)).Value = SessionID
                cmd.Parameters.Add(New SqlParameter("@ApplicationID", SqlDbType.Int)).Value = ApplicationID

                ret = CInt(GetValueFromCommand(cmd))
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Checks whether an employee number is already held by another employee. It disposes and
        ''' clears the caller's dt, then fills dt with a copy of the first result table. It returns
        ''' True only when the first row's EmployeeID differs from EmployeeID. For example, if the
        ''' number is held by ID 12, passing 12 gives False, while passing 30, or 0, gives True.
        ''' </summary>
        Public Function RetrieveEmployeeByNumber(ByVal EmployeeNumber As String, ByVal EmployeeID As Long,
                                                 ByRef dt As DataTable) As Boolean
            Dim ds As DataSet
            Dim cmd As SqlCommand = Nothing
            Dim ret As Boolean = False

            Try
                cmd = New SqlCommand("[prk].[LookupEmployeeByEmployeeNumber]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                ' dt is ByRef, so the caller's table is disposed here. If nothing is found or an
                ' exception is thrown, dt stays Nothing.
                If dt IsNot Nothing Then
                    dt.Dispose()
                    dt = Nothing
                End If

                ' An empty number leaves @EmployeeNumber out, and the procedure runs without it.
                If Not String.IsNullOrEmpty(EmployeeNumber) Then
                    cmd.Parameters.Add("@EmployeeNumber", SqlDbType.NVarChar).Value = EmployeeNumber
                End If

                _PropertyID = CInt(ConfigHandler.GetConfigValue("PropertyID", "1"))

                If (_PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ds = GetDataSetFromCommand(cmd)

                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            dt = ds.Tables(0).Copy
                            ' Only the first row is compared. CLng throws if EmployeeID is DBNull,
                            ' and that exception is logged and rethrown.
                            If CLng(dt.Rows(0).Item("EmployeeID")) = EmployeeID Then
                                ret = False
                            Else
                                ret = True
                            End If
                        Else
                            ret = False
                        End If
                    Else
                        ret = False
                    End If
                End If
                ' If GetDataSetFromCommand returns Nothing, ret keeps its initial False and dt
                ' stays Nothing.
                Return ret
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                Throw
            Finally
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                ' GC.Collect forces a full collection on every call, after the DataSet and the
                ' command have been disposed.
                GC.Collect()
            End Try
        End Function

        ''' <summary>
        ''' Returns the TotalFronts value from the first row, or -1 when no table or row comes back
        ''' or any exception occurs. Exceptions are swallowed: the Catch sets -1, and the Return
        ''' after the Try block hands it back.
        ''' </summary>
        Public Function RetrieveEmployeeCurrentNumberOfFronts(ByVal EmployeeID As Integer) As Integer
            Dim ds As DataSet
            Dim cmd As SqlCommand = Nothing
            Dim ret As Integer = -1

            Try
                cmd = New SqlCommand("[prk].[RetrieveEmployeeCurrentNumberOfFronts]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                cmd.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = EmployeeID


                ds = GetDataSetFromCommand(cmd)

                ' When GetDataSetFromCommand returns Nothing, ret keeps its initial -1.
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' CInt throws on a DBNull or non-numeric TotalFronts, and the Catch
                            ' turns that into -1.
                            ret = CInt(ds.Tables(0).Rows(0).Item("TotalFronts"))
                        Else
                            ret = -1
                        End If
                    Else
                        ret = -1
                    End If
                End If
                Return ret
            Catch ex As Exception
                _log.Error($"{MethodInfo.GetCurrentMethod().ReflectedType.FullName} - {MethodInfo.GetCurrentMethod().Name}", ex)
                ret = -1
            Finally
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                GC.Collect()
            End Try
            Return ret
        End Function
    End Class
End Namespace
