' Reads and writes shared-account records through two stored procedures. RetrieveSharedAccounts
' builds a parameterised command, optionally scoped to one account, to the configured property and
' to a caller-supplied connection, and returns the list from the inherited GetListFromCommand.
' AddUpdateOrDeleteSharedAccount sends the account fields plus an action code. It reads a status
' row from the returned data set and the @RowCount and @Identity output parameters, reports
' success as a Boolean, and writes a new ID back into the caller's object on add. Both methods log
' and rethrow exceptions, and dispose their command in Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
    Public Class SharedAccountDAL
        Inherits GenericDALv2(Of SharedAccount)
        Public Function RetrieveSharedAccounts(Optional ByVal SharedAccountID As Integer = -1, Optional ConnectionString As String = "") As List(Of SharedAccount)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("val.RetrieveSharedAccounts")
                cmd.CommandType = CommandType.StoredProcedure
                If SharedAccountID <> -1 Then
                    cmd.Parameters.Add(New SqlParameter("@SharedAccountID", SqlDbType.Int)).Value = SharedAccountID
                End If
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                ' Property 1, the fallback passed to GetConfigValue, adds no @PropertyID; only
                ' values above 1 are sent.
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                ' With an empty or missing ConnectionString the command's connection is left unset
                ' and is left to GetListFromCommand; otherwise a connection built from the given
                ' string is attached.
                If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)
                Return Me.GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveSharedAccounts"), ex)
                ' Unlike the retrieval-time DALs, failures reach the caller as exceptions after
                ' logging instead of as a Nothing result.
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function

        Public Function AddUpdateOrDeleteSharedAccount(ByRef SharedAccount As SharedAccount, ByVal Action As Integer, ByVal UserName As String) As Boolean
            Dim cmd As SqlCommand
            Dim DS As DataSet
            Try
                cmd = New SqlCommand("val.AddUpdateOrDeleteSharedAccounts")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@SharedAccountID", SqlDbType.Int)).Value = SharedAccount.SharedAccountID
                ' Action 3 sends only the ID, action, output slots and user name. Every other
                ' action also sends the account fields and, when above 1, the configured property
                ' ID.
                If (Action <> 3) Then
                    ' An empty or null description is left out rather than sent as an empty
                    ' string.
                    If Not String.IsNullOrEmpty(SharedAccount.SharedAccountDesc) Then cmd.Parameters.Add(New SqlParameter("@SharedAccountDesc", SqlDbType.NVarChar)).Value = SharedAccount.SharedAccountDesc
                    cmd.Parameters.Add(New SqlParameter("@FirstName", SqlDbType.NVarChar)).Value = SharedAccount.FirstName
                    cmd.Parameters.Add(New SqlParameter("@LastName", SqlDbType.NVarChar)).Value = SharedAccount.LastName
                    cmd.Parameters.Add(New SqlParameter("@Address1", SqlDbType.NVarChar)).Value = SharedAccount.Address1
                    cmd.Parameters.Add(New SqlParameter("@Address2", SqlDbType.NVarChar)).Value = SharedAccount.Address2
                    cmd.Parameters.Add(New SqlParameter("@City", SqlDbType.NVarChar)).Value = SharedAccount.City
                    cmd.Parameters.Add(New SqlParameter("@StateAbbrev", SqlDbType.NVarChar)).Value = SharedAccount.StateAbbrev
                    cmd.Parameters.Add(New SqlParameter("@ZipCode", SqlDbType.NVarChar)).Value = SharedAccount.ZipCode
                    cmd.Parameters.Add(New SqlParameter("@Phone", SqlDbType.NVarChar)).Value = SharedAccount.Phone
                    cmd.Parameters.Add(New SqlParameter("@Email", SqlDbType.NVarChar)).Value = SharedAccount.Email
                    ' Non-positive time zone IDs are sent as SQL NULL: for example, 5 is passed
                    ' through DBHelper.CheckSqlInt, while 0 or -1 become DBNull.
                    If SharedAccount.AccessTimeZoneID > 0 Then
                        cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(SharedAccount.AccessTimeZoneID)
                    Else
                        cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneID", SqlDbType.Int)).Value = DBNull.Value
                    End If
                    cmd.Parameters.Add(New SqlParameter("@MaximumConcurrentVehiclesOnProperty", SqlDbType.Int)).Value = SharedAccount.MaximumConcurrentVehiclesOnProperty
                    cmd.Parameters.Add(New SqlParameter("@DoNotUseTimeZone", SqlDbType.Bit)).Value = SharedAccount.DoNotUseTimeZone
                    _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                    If _PropertyID > 1 Then
                        cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If

                End If
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' These output parameters carry the affected-row count and the new identity back,
                ' and they are read from cmd after GetDataSetFromCommand returns.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                DS = GetDataSetFromCommand(cmd)
                ' A missing data set, one with no tables, or a first table with no rows each
                ' returns False with its own error log entry.
                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table is a status row whose ErrorNumber
                            ' is 0 on success. Any other value takes the branch that logs that
                            ' row's severity, state, procedure, line and message columns and
                            ' returns False.
                            Dim ErrorNum As Integer = DS.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNum = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Success needs both ErrorNumber 0 and at least one affected
                                    ' row. For example, ErrorNumber 0, @RowCount 1, Action equal
                                    ' to ActionMode.Add and @Identity 42 returns True and sets
                                    ' SharedAccount.SharedAccountID to 42, while @RowCount 0
                                    ' returns False with only a warning.
                                    If (CInt(cmd.Parameters("@RowCount").Value) > 0) Then
                                        AddUpdateOrDeleteSharedAccount = True
                                        If (Action = ActionMode.Add) Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                SharedAccount.SharedAccountID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        AddUpdateOrDeleteSharedAccount = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddUpdateOrDeleteSharedAccount = False
                                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteSharedAccount", CStr(DS.Tables(0).Rows(0)("ErrorNumber")), CStr(DS.Tables(0).Rows(0)("ErrorSeverity")), CStr(DS.Tables(0).Rows(0)("ErrorState")), CStr(DS.Tables(0).Rows(0)("ErrorProcedure")), CStr(DS.Tables(0).Rows(0)("ErrorLine")), CStr(DS.Tables(0).Rows(0)("ErrorMessage"))))
                            End If
                        Else
                            AddUpdateOrDeleteSharedAccount = False
                            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteSharedAccount"))
                        End If
                    Else
                        AddUpdateOrDeleteSharedAccount = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteSharedAccount"))
                    End If
                Else
                    AddUpdateOrDeleteSharedAccount = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "AddUpdateOrDeleteSharedAccount"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddUpdateOrDeleteSharedAccount"), ex)
                ' The caller never sees this False because the exception is rethrown.
                AddUpdateOrDeleteSharedAccount = False
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                ' The data set is disposed along with the command on every path, including after a
                ' rethrow.
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

    End Class
End Namespace
