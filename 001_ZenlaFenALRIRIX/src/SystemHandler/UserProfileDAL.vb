' Provides data access for user profiles through two stored procedures in the syst schema. One
' reads profiles, optionally filtered by ID. The other adds, updates or deletes a profile together
' with its permission, report, discount, rate and discount-reason access levels. Both build a
' SqlCommand, add @PropertyID only when the configured PropertyID exceeds 1, and pass the command
' to GetListFromCommand or GetDataSetFromCommand. The write path turns each non-empty access
' dictionary into a table-valued parameter via CreatePermissionsTable, then decides success from
' the returned status row and the @RowCount and @Identity output parameters.
Imports System.Data.SqlClient

Imports CommonUtilities
Imports CommonUtilities.Enums
Imports ZenlaFen.BRAMEVEX_Objects


Namespace SystemHandler

    Public Class UserProfileDAL
        Inherits GenericDALv2(Of UserProfile)


        Public Sub New()

        End Sub


        Public Function RetrieveUserProfiles(Optional ByVal UserProfileID As Integer = -1) As List(Of UserProfile)

            Dim Command As SqlCommand = Nothing

            Try
                'Create the SQL Command object to execute store procedure
                Command = New SqlCommand("syst.RetrieveUserProfiles")
                Command.CommandType = CommandType.StoredProcedure

                'Create cmd @params with the values from the respective function params
                If UserProfileID <> -1 Then
                    Command.Parameters.Add(New SqlParameter("@UserProfileID", SqlDbType.Int)).Value = UserProfileID
                End If

                'create PropertyID param with the value from the config
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                ' The property filter is sent only for values above 1. With the default "1" or a
                ' configured 1 the parameter is omitted, while a configured 2 adds @PropertyID =
                ' 2.
                If (_PropertyID > 1) Then
                    Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                Return GetListFromCommand(Command)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveUserProfiles"), ex)
                ' The log entry is written before rethrowing, so the failure is recorded even if
                ' the caller handles the exception; the caller receives the exception, not
                ' Nothing.
                RetrieveUserProfiles = Nothing
                Throw
            Finally
                ' Runs after both the Return and a rethrow, so the command is disposed once the
                ' list has been produced or the call has failed.
                If (Command IsNot Nothing) Then
                    Command.Dispose()
                End If
                Command = Nothing
            End Try

        End Function

        Public Function AddUpdateOrDeleteUserProfile(ByVal UserProfile As UserProfile, ByVal ProfilesPermissions As Dictionary(Of Integer, AccessLevel), ByVal ProfilesReports As Dictionary(Of Integer, CommonUtilities.Enums.AccessLevel), ByVal ProfilesDiscounts As Dictionary(Of Integer, CommonUtilities.Enums.AccessLevel), ByVal ProfilesRates As Dictionary(Of Integer, CommonUtilities.Enums.AccessLevel), ByVal Action As Integer, ByVal UserName As String, ByVal ProfilesDiscountReasons As Dictionary(Of Integer, CommonUtilities.Enums.AccessLevel)) As Boolean

            Dim Command As SqlCommand = Nothing
            Dim ErrNumber As Integer
            Dim DS As DataSet = Nothing

            Try

                Command = New SqlCommand("syst.AddUpdateOrDeleteUserProfile")
                Command.CommandType = CommandType.StoredProcedure

                'Params common for Add (1), update (2) and delete (3) actions
                Command.Parameters.Add(New SqlParameter("@UserProfileID", SqlDbType.Int)).Value = UserProfile.UserProfileID
                Command.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                'Additional parameter for Add and update actions only
                If (Action <> 3) Then

                    ' A null or empty description is omitted rather than sent, so no
                    ' @UserProfileDesc reaches the procedure in that case.
                    If Not String.IsNullOrEmpty(UserProfile.UserProfileDesc) Then
                        Command.Parameters.Add(New SqlParameter("@UserProfileDesc", SqlDbType.NVarChar)).Value = UserProfile.UserProfileDesc
                    End If

                    ' Each list is sent only when it has entries; an empty dictionary leaves its
                    ' table parameter off entirely.
                    If (ProfilesPermissions.Count > 0) Then
                        Command.Parameters.Add(New SqlParameter("@PermissionsList", SqlDbType.Structured)).Value = CreatePermissionsTable(ProfilesPermissions)
                    End If

                    If (ProfilesReports.Count > 0) Then
                        Command.Parameters.Add(New SqlParameter("@ReportsList", SqlDbType.Structured)).Value = CreatePermissionsTable(ProfilesReports)
                    End If

                    If (ProfilesDiscounts.Count > 0) Then
                        Command.Parameters.Add(New SqlParameter("@DiscountsList", SqlDbType.Structured)).Value = CreatePermissionsTable(ProfilesDiscounts)
                    End If

                    If (ProfilesRates.Count > 0) Then
                        Command.Parameters.Add(New SqlParameter("@RatesList", SqlDbType.Structured)).Value = CreatePermissionsTable(ProfilesRates)
                    End If

                    If (ProfilesDiscountReasons.Count > 0) Then
                        Command.Parameters.Add(New SqlParameter("@DiscountReasonsList", SqlDbType.Structured)).Value = CreatePermissionsTable(ProfilesDiscountReasons)
                    End If

                    'add param for the id property
                    _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                    If (_PropertyID > 1) Then
                        Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If
                End If

                ' Parameters of a stored procedure command are bound by name, so adding @Action
                ' after the optional parameters does not change how they are matched.
                Command.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action


                'For all actions
                Command.Parameters.Add(New SqlParameter("@RowCount", System.Data.SqlDbType.Int)).Direction = System.Data.ParameterDirection.Output
                ' Both outputs are declared for every action so they can be read after execution;
                ' @Identity is only read back when adding.
                Command.Parameters.Add(New SqlParameter("@Identity", System.Data.SqlDbType.Int)).Direction = System.Data.ParameterDirection.Output

                DS = GetDataSetFromCommand(Command)

                ' The procedure is expected to return a status row holding ErrorNumber and related
                ' columns. A missing DataSet, table or row counts as failure, and the Else branch
                ' logs which of these was absent.
                If DS IsNot Nothing AndAlso DS.Tables.Count > 0 AndAlso DS.Tables(0).Rows.Count > 0 Then
                    ErrNumber = CType(DS.Tables(0).Rows(0)("ErrorNumber"), Integer)

                    If ErrNumber = 0 Then

                        'Check that the operation affected at least one row
                        If Command.Parameters.Contains("@RowCount") Then
                            ' A zero row count without a SQL error still returns False with a
                            ' warning, for example when the procedure reports @RowCount = 0.
                            If CType(Command.Parameters("@RowCount").Value, Integer) > 0 Then

                                AddUpdateOrDeleteUserProfile = True

                                'Populate the upp object with the id value generated by sql to return the new object created
                                If (Action = 1) Then
                                    If Command.Parameters.Contains("@Identity") Then
                                        ' The caller's UserProfile object is changed in place: its
                                        ' UserProfileID becomes the generated @Identity value, so
                                        ' the caller can use that same object as the newly created
                                        ' profile.
                                        UserProfile.UserProfileID = CType(Command.Parameters("@Identity").Value, Integer)
                                    End If

                                End If
                            Else
                                AddUpdateOrDeleteUserProfile = False
                                _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                            End If
                        End If

                    Else
                        AddUpdateOrDeleteUserProfile = False
                        ' The details come from the same status row, so the procedure's severity,
                        ' state, procedure name, line and message are logged alongside the error
                        ' number.
                        _log.Error(String.Format("An error ocurred on method {0}, UserProfileDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", _
                                            "AddUpdateOrDeleteUserProfile", CStr(DS.Tables(0).Rows(0)("ErrorNumber")), CStr(DS.Tables(0).Rows(0)("ErrorSeverity")), CStr(DS.Tables(0).Rows(0)("ErrorState")), CStr(DS.Tables(0).Rows(0)("ErrorProcedure")), CStr(DS.Tables(0).Rows(0)("ErrorLine")), CStr(DS.Tables(0).Rows(0)("ErrorMessage"))))
                    End If

                Else
                    AddUpdateOrDeleteUserProfile = False

                    If DS Is Nothing Then
                        _log.Error(String.Format("An error ocurred on method {0}, UserProfileDAL. DS variable is nothing", _
                                                "AddUpdateOrDeleteUserProfile"))
                    ElseIf DS.Tables Is Nothing OrElse DS.Tables.Count <= 0 Then
                        _log.Error(String.Format("An error ocurred on method {0}, UserProfileDAL. DS.Tables = 0, expecting > 0 ", _
                                                    "AddUpdateOrDeleteUserProfile"))
                    ElseIf DS.Tables(0).Rows.Count <= 0 Then
                        _log.Error(String.Format("An error ocurred on method {0}, UserProfileDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", _
                                                    "AddUpdateOrDeleteUserProfile"))
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, UserProfileDAL.", _
                                            "AddUpdateOrDeleteUserProfile"), ex)
                ' Any exception from building or running the command is logged and rethrown,
                ' including a null dictionary on add or update, so the caller sees the exception
                ' rather than False.
                AddUpdateOrDeleteUserProfile = False
                Throw
            Finally
                If (Command IsNot Nothing) Then
                    Command.Dispose()
                End If
                Command = Nothing

                ' The DataSet is disposed only here, after the Try block has finished reading its
                ' status row.
                If (DS IsNot Nothing) Then
                    DS.Dispose()
                    DS = Nothing
                End If

            End Try

        End Function

        ''' <summary>
        ''' Turns an ID-to-access-level map into a two-column integer table with one row per
        ''' dictionary entry, for use as a Structured parameter. The key goes first and the level
        ''' second, because table-valued parameter columns are matched by position. For example, key
        ''' 12 mapped to a level whose value is 2 becomes the row (12, 2).
        ''' </summary>
        Private Function CreatePermissionsTable(PermissionsDictionary As Dictionary(Of Integer, AccessLevel)) As DataTable
            Dim permTable As New DataTable("temp")
            Dim PermissionColumn As New DataColumn("iKey", System.Type.GetType("System.Int32"))
            Dim AccessLevelColumn As New DataColumn("iValue", System.Type.GetType("System.Int32"))
            Dim row As Object()

            permTable.Columns.Add(PermissionColumn)
            permTable.Columns.Add(AccessLevelColumn)

            ' Dictionary keys are unique, so each ID yields exactly one iKey row and the table
            ' never holds duplicate keys.
            For Each permID As Integer In PermissionsDictionary.Keys
                row = {permID, PermissionsDictionary(permID)}

                permTable.Rows.Add(row)

            Next

            Return permTable
        End Function


    End Class


End Namespace
