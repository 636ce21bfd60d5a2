' Reads users with their data-flow permissions, and writes single permission changes, through
' stored procedures called via the inherited GetDataSetFromCommand. RetrieveUsers sends only the
' filters that differ from their defaults. It maps the first result table to User objects and the
' second to ICDFPermission objects, then gives each user the permissions whose UserID matches.
' AddUpdateOrDeletePermission sends one permission with an Action code, then reads an error row
' from the result and the @RowCount and @Identity outputs to decide a Boolean result. Both methods
' log exceptions through _log, rethrow them and dispose their command in Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports CommonUtilities.SqlCommandHelpers
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ICDataFlowHandler
''' <summary>
''' Typed on User for GenericDALv2 and declares no fields, so each call builds and disposes its own
''' command and shares only inherited members such as _log.
''' </summary>
Public Class UserDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.User)

#Region "Inits"

#End Region

#Region "UserDAL Methods"
    ''' <summary>
    ''' Each filter is sent only when it differs from its default: -1 for UserID and an empty string
    ''' for each name filter. The result is Nothing, not an empty list, when the procedure yields no
    ''' DataSet, no table or no rows.
    ''' </summary>
    Public Function RetrieveUsers(Optional UserID As Integer = -1, _
                                  Optional FilterFirstName As String = "", _
                                  Optional FilterLastName As String = "", _
                                  Optional FilterUserName As String = "", _
                                  Optional ActiveUsers As Boolean = True, _
                                  Optional DisableUsers As Boolean = False, _
                                  Optional ConnectionString As String = "") As List(Of BRAMEVEX_Objects.User)
        Dim lReturn As List(Of BRAMEVEX_Objects.User) = Nothing
        Dim cmdToExecute As SqlCommand
        Dim ds As DataSet
      
        Try
            cmdToExecute = New SqlCommand("syst.RetrieveUsers")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            ' Without a connection string, the command is built with no connection of its own.
            If Not (String.IsNullOrEmpty(ConnectionString)) Then
                cmdToExecute.Connection = New SqlConnection(ConnectionString)
            End If

            ' @ForICDataFlow is sent as True on every call, whatever filters are given.
            cmdToExecute.Parameters.Add(New SqlParameter("@ForICDataFlow", SqlDbType.Bit)).Value = True
            If UserID <> -1 Then
                cmdToExecute.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
            End If
            If FilterFirstName <> "" Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FilterFirstName", SqlDbType.NVarChar)).Value = FilterFirstName
            End If
            If FilterLastName <> "" Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FilterLastName", SqlDbType.NVarChar)).Value = FilterLastName
            End If
            If FilterUserName <> "" Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FilterUserName", SqlDbType.NVarChar)).Value = FilterUserName
            End If
            ' A False flag does not send 0; it leaves @ActiveUsers (or @DisableUsers below) off
            ' the call entirely.
            If ActiveUsers Then
                cmdToExecute.Parameters.Add(New SqlParameter("@ActiveUsers", SqlDbType.Bit)).Value = ActiveUsers
            End If
            If DisableUsers Then
                cmdToExecute.Parameters.Add(New SqlParameter("@DisableUsers", SqlDbType.Bit)).Value = DisableUsers
            End If

            ds = GetDataSetFromCommand(cmdToExecute)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    ' Permissions are attached only when the first table has rows, so with zero
                    ' users the second table is never read.
                    If ds.Tables(0).Rows.Count > 0 Then
                        lReturn = ConnectionHelper.ConvertToList(Of User)(ds.Tables(0))
                        If ds.Tables.Count > 1 Then
                            Dim lICDFPermissions As List(Of ICDFPermission)
                            lICDFPermissions = ConnectionHelper.ConvertToList(Of ICDFPermission)(ds.Tables(1))
                            ' Matches permissions to users by UserID. With users 7 and 9 and
                            ' permission rows for 7, 7 and 9, user 7 gets two entries and user 9
                            ' gets one. A user with no matching rows gets an empty list, not
                            ' Nothing. The whole permission list is scanned once per user.
                            For Each login As User In lReturn
                                Dim loginUserID As Integer = login.UserID
                                ' ToList runs the filter immediately, so each user's list is fixed
                                ' before the loop moves to the next user.
                                login.ICDFPermissions = lICDFPermissions.Where(Function(re) re.UserID = loginUserID).ToList
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetrieveUsers"), ex)
            lReturn = Nothing

            ' Rethrows after logging, so callers see the original exception rather than a Nothing
            ' result.
            Throw
        Finally
            ' Runs on every path, including the rethrow, so the command is always disposed.
            If Not cmdToExecute Is Nothing Then
                cmdToExecute.Dispose()
            End If

            cmdToExecute = Nothing
        End Try

        Return lReturn
    End Function

    Public Function AddUpdateOrDeletePermission(ByRef Permission As ICDFPermission, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim bReturn As Boolean
        Dim intErrorNumber As Integer
        Dim myCMD As SqlCommand
        Dim ds As DataSet

        Try
            myCMD = New SqlCommand("icd.AddUpdateOrDeletePermissions")
            myCMD.CommandType = CommandType.StoredProcedure

            myCMD.Parameters.Add(New SqlParameter("@PermissionID", SqlDbType.BigInt)).Value = Permission.PermissionID

            ' For Action 3 or 5, only the PermissionID key, the action, the outputs and the user
            ' name are sent. Every other Action also sends UserID, PropertyID, LocationID and
            ' AccessLevel.
            If (Action <> 3 And Action <> 5) Then
                myCMD.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = Permission.UserID
                myCMD.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = Permission.PropertyID
                myCMD.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = Permission.LocationID
                myCMD.Parameters.Add(New SqlParameter("@AccessLevel", SqlDbType.TinyInt)).Value = Permission.AccessLevel
            End If

            myCMD.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' @RowCount and @Identity are filled by the procedure and read only after
            ' GetDataSetFromCommand returns.
            myCMD.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            myCMD.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            myCMD.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = GetDataSetFromCommand(myCMD)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first table carries the procedure's error report;
                        ' ErrorNumber 0 means no error.
                        intErrorNumber = CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), Integer)
                        If intErrorNumber = 0 Then
                            If myCMD.Parameters.Contains("@RowCount") Then
                                ' Zero affected rows counts as failure even when there is no
                                ' error, and only a warning is logged.
                                If CType(myCMD.Parameters.Item("@RowCount").Value, Integer) > 0 Then
                                    bReturn = True
                                    ' For example, Action 1 with @RowCount 1 and @Identity 42 sets
                                    ' Permission.PermissionID to 42 and returns True. Other
                                    ' actions leave the ID as passed.
                                    If Action = 1 Then
                                        If myCMD.Parameters.Contains("@Identity") Then
                                            Permission.PermissionID = CType(myCMD.Parameters.Item("@Identity").Value, Integer)
                                        End If
                                    End If
                                Else
                                    bReturn = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            bReturn = False
                            ErrorId = intErrorNumber
                            ' Logs the procedure's ErrorSeverity, ErrorState, ErrorProcedure,
                            ' ErrorLine and ErrorMessage columns, each converted to String.
                            _log.Error(String.Format("An error ocurred on method {0}, UserDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeletePermissions", CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), String), CType(ds.Tables(0).Rows(0).Item("ErrorSeverity"), String), CType(ds.Tables(0).Rows(0).Item("ErrorState"), String), CType(ds.Tables(0).Rows(0).Item("ErrorProcedure"), String), CType(ds.Tables(0).Rows(0).Item("ErrorLine"), String), CType(ds.Tables(0).Rows(0).Item("ErrorMessage"), String)))
                        End If
                    Else
                        ' An empty table, a missing table or no DataSet each return False with a
                        ' logged error, without throwing.
                        bReturn = False
                        _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeletePermissions"))
                    End If
                Else
                    bReturn = False
                    _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeletePermissions"))
                End If
            Else
                bReturn = False
                _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS variable is nothing", "AddUpdateOrDeletePermissions"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "AddUpdateOrDeletePermissions"), ex)
            bReturn = False

            Throw
        Finally
            If Not myCMD Is Nothing Then
                myCMD.Dispose()
            End If

            myCMD = Nothing
        End Try

        Return bReturn
    End Function

#End Region

End Class
End Namespace
