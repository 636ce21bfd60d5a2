' Two data-access classes each build a stored-procedure SqlCommand and pass it to an inherited
' GenericDALv2 helper to run. They turn the result into a Boolean, a list, or a set of ByRef
' output lists. LogInOutDAL writes log-in and log-out rows through one procedure, and an @Action
' value of 1 or 2 tells the two calls apart. PermissionsDAL reads permission lists, maps
' multi-table DataSets onto typed lists by table position, and writes permission rows through
' procedures that return an error row plus @RowCount and @Identity outputs. Many methods reload
' the PropertyID setting into the inherited field _PropertyID on every call and send it only when
' it exceeds 1. Each method creates and disposes its own command, so calls need no particular
' order, but failure handling varies: some methods log and return False or Nothing, while others
' log and rethrow.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Xml.Serialization

Namespace SystemHandler
''' <summary>
''' Wraps the syst.AddOrUpdateLogInOut procedure for a user on a device, with one method for opening
''' the record and one for closing it.
''' </summary>
Public Class LogInOutDAL
    Inherits GenericDALv2(Of LogInOut)

    Public Function InsertLILO(ByVal UserID As Integer, ByVal DeviceID As Integer, ByVal LogInDateTime As DateTime) As Boolean
        Dim bRes As Boolean = False
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.AddOrUpdateLogInOut")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Parameters.Add("@UserID", SqlDbType.Int).Value = UserID
            cmdToExecute.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
            cmdToExecute.Parameters.Add("@LogInDateTime", SqlDbType.DateTime).Value = LogInDateTime
            ' Action 1 is the insert path of the shared procedure; UpdateLILO uses 2 on the same
            ' procedure.
            cmdToExecute.Parameters.Add("@Action", SqlDbType.Int).Value = 1

            ' The setting is read as a string and then compared with the Integer 1, which converts
            ' it to a number. For example, "3" gives 3 > 1, so @PropertyID = 3 is added. The
            ' default "1" leaves the parameter off entirely.
            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' The procedure's reply is compared as text, so only the exact value "1" counts as
            ' success.
            If Me.GetValueFromCommand(cmdToExecute) = "1" Then
                bRes = True
            Else
                bRes = False
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "InsertLILO"), ex)

            bRes = False
        Finally
            ' Runs on both success and failure, so the command is disposed even when the Catch
            ' branch has already set the result.
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try
        Return bRes
    End Function


    Public Function UpdateLILO(ByVal UserID As Integer, ByVal DeviceID As Integer, ByVal LogInDateTime As DateTime, ByVal LogOutDateTime As DateTime) As Boolean
        Dim bRes As Boolean = False
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.AddOrUpdateLogInOut")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Parameters.Add("@UserID", SqlDbType.Int).Value = UserID
            cmdToExecute.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
            cmdToExecute.Parameters.Add("@LogInDateTime", SqlDbType.DateTime).Value = LogInDateTime
            cmdToExecute.Parameters.Add("@LogOutDateTime", SqlDbType.DateTime).Value = LogOutDateTime
            ' Action 2 selects the update path of the same procedure.
            cmdToExecute.Parameters.Add("@Action", SqlDbType.Int).Value = 2

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            If Me.GetValueFromCommand(cmdToExecute) = "1" Then
                bRes = True
            Else
                bRes = False
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "UpdateLILO"), ex)

            bRes = False
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try
        Return bRes
    End Function

End Class
''' <summary>
''' Reads permission lists and per-user or per-profile permission bundles, and adds, updates or
''' deletes permission rows and per-user additional permissions.
''' </summary>
Public Class PermissionsDAL

    Inherits GenericDALv2(Of Permission)


    ''' <summary>
    ''' Lists permissions for one application through syst.GetPermissions. On any exception it logs
    ''' and returns Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function GetPermissionsList(ByVal iApplicationID As Integer) As List(Of Permission)
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.GetPermissions")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            cmdToExecute.Parameters.Clear()
            ' No SqlDbType is given, so the parameter type is inferred from the Integer value.
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@ApplicationID", iApplicationID))


            Dim lstRes = Me.GetListFromCommand(Of Permission)(cmdToExecute)
            Return lstRes

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "GetPermissionsList"), ex)
            Return Nothing
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the permissions of one user through syst.GetUserPermissions. Like GetPermissionsList,
    ''' it returns Nothing on failure instead of throwing.
    ''' </summary>
    Public Function GetUserPermissionsList(ByVal iUserID As Integer) As List(Of Permission)
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.GetUserPermissions")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserID", iUserID))


            Dim lstRes = Me.GetListFromCommand(Of Permission)(cmdToExecute)
            Return lstRes

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "GetUserPermissionsList"), ex)
            Return Nothing
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retrieves all permissions available or specific permission if the parameter is provided.
    ''' </summary>
    ''' <param name="PermissionID">Set this value to retrieve a specific permission, otherwise all permissions will be retrieved</param>
    ''' <returns>List(Of Permission)</returns>
    Public Function RetrievePermissions(Optional ByVal PermissionID As Integer = -1, Optional ApplicationID As Integer = -1, Optional PermissionParentID As Integer = -1) As List(Of Permission)
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.RetrievePermissions")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            ' -1 is the "not supplied" sentinel for all three filters, and each filter present is
            ' sent as its own parameter. For example, RetrievePermissions(ApplicationID:=5) sends
            ' only @ApplicationID = 5, and a call with no arguments sends no parameters at all. A
            ' real value of -1 cannot be requested.
            If PermissionID <> -1 Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionID", SqlDbType.Int)).Value = PermissionID
            If ApplicationID <> -1 Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@ApplicationID", SqlDbType.Int)).Value = ApplicationID
            If PermissionParentID <> -1 Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionParentID", SqlDbType.Int)).Value = PermissionParentID

            ' The call names no type argument, and the result is returned as the method's List(Of
            ' Permission).
            Dim lstRes = Me.GetListFromCommand(cmdToExecute)
            Return lstRes
        Catch ex As Exception
            ' Unlike the two list methods above, this one rethrows after logging, so callers
            ' receive the exception.
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrievePermissions"), ex)
            Throw
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the permissions of a user profile from the first result table. It returns an empty
    ''' list, not Nothing, when there are no rows, and it rethrows on error.
    ''' </summary>
    Public Function RetrievePermissionByUserProfile(ByVal UserProfileID As Integer) As List(Of Permission)

        Dim lstRes As New List(Of Permission)

        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.RetrievePermissionByUserProfile")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            ' The check runs before any parameter is added. The thrown exception is caught by this
            ' method's own Catch, logged and rethrown.
            If UserProfileID = -1 Then Throw New Exception("UserProfile not valid")

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserProfileID", SqlDbType.Int)).Value = UserProfileID

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' The DataSet must exist, hold at least one table, and have rows in table 0 before
            ' conversion. Otherwise the empty list created at the top is returned.
            ds = Me.GetDataSetFromCommand(cmdToExecute)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        lstRes = ConvertToList(Of Permission)(ds.Tables(0))
                    End If
                End If

            End If

            Return lstRes
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrievePermissionsByUserProfile"), ex)
            Throw
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing

            ' The DataSet is disposed together with the command, so the returned list must not
            ' depend on it. ConvertToList has already produced a separate List by this point.
            If ds IsNot Nothing Then ds.Dispose()
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls the same procedure as RetrievePermissionByUserProfile but reads several result tables
    ''' into the ByRef lists. A list is replaced only when its matching table has rows, so a
    ''' caller's earlier contents survive otherwise. Exceptions are logged and the method returns
    ''' False rather than rethrowing.
    ''' </summary>
    Public Function RetrievePermissionAndReportsByUserProfile(ByVal UserProfileID As Integer, ByRef Permissions As List(Of Permission), ByRef Reports As List(Of Report), ByRef Discounts As List(Of Discount), ByRef Rates As List(Of Rate), Optional ClientID As String = "", Optional ByRef DiscountReasons As List(Of DiscountReason) = Nothing) As Boolean
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim bRes As Boolean = False
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.RetrievePermissionByUserProfile")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            If UserProfileID = -1 Then Throw New Exception("UserProfile not valid")

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserProfileID", SqlDbType.Int)).Value = UserProfileID

            ' Supplying ClientID changes the shape of the result: the procedure is then read as
            ' returning discounts and discount reasons instead of the full bundle.
            If Not String.IsNullOrEmpty(ClientID) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@ClientID", SqlDbType.NVarChar)).Value = ClientID

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ds = Me.GetDataSetFromCommand(cmdToExecute)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    ' Without ClientID, the tables are read by position: 0 permissions, 1 reports,
                    ' 2 discounts, 3 rates, 4 discount reasons. Tables 2 to 4 are guarded by
                    ' Tables.Count, but table 1 is expected whenever table 0 has rows.
                    If String.IsNullOrEmpty(ClientID) Then
                        If ds.Tables(0).Rows.Count > 0 Then

                            Permissions = ConvertToList(Of Permission)(ds.Tables(0))
                            If ds.Tables(1).Rows.Count > 0 Then Reports = ConvertToList(Of Report)(ds.Tables(1))
                            If ds.Tables.Count > 2 Then
                                If ds.Tables(2).Rows.Count > 0 Then Discounts = ConvertToList(Of Discount)(ds.Tables(2))
                            End If
                            If ds.Tables.Count > 3 Then
                                If ds.Tables(3).Rows.Count > 0 Then Rates = ConvertToList(Of Rate)(ds.Tables(3))
                            End If
                            If ds.Tables.Count > 4 Then
                                If ds.Tables(4).Rows.Count > 0 Then DiscountReasons = ConvertToList(Of DiscountReason)(ds.Tables(4))
                            End If
                            ' Success depends only on table 0 having rows. Empty report, discount
                            ' or rate tables still return True, while an empty table 0 returns
                            ' False with no list assigned.
                            bRes = True
                        End If
                    Else
                        ' With ClientID, table 0 holds discounts and table 1 holds discount
                        ' reasons, and both tables are expected. The method returns True if either
                        ' table has rows. For example, 0 discounts and 2 reasons gives True with
                        ' only DiscountReasons assigned.
                        If ds.Tables(0).Rows.Count > 0 Then
                            Discounts = ConvertToList(Of Discount)(ds.Tables(0))
                            bRes = True
                        End If
                        If ds.Tables(1).Rows.Count > 0 Then
                            DiscountReasons = ConvertToList(Of DiscountReason)(ds.Tables(1))
                            bRes = True
                        End If

                    End If

                End If


            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrievePermissionsByUserProfile"), ex)
            bRes = False
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return bRes
    End Function


    Public Function RetrieveAdditionalPermissionAndReportsByUserID(ByVal UserID As Integer, ByRef Permissions As List(Of Permission), ByRef Reports As List(Of Report), ByRef Discounts As List(Of Discount), ByRef Rates As List(Of Rate), Optional ClientID As String = "", Optional ByRef DiscountReasons As List(Of DiscountReason) = Nothing, Optional ByRef UserAccessApplications As List(Of UserAccess) = Nothing, Optional ByRef UserAccessReports As List(Of UserAccess) = Nothing) As Boolean
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim bRes As Boolean = False
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.RetrievePermissionByUserID")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            ' Rejects -1 before the parameter is added, and this method's Catch turns the
            ' exception into a False result.
            If UserID = -1 Then Throw New Exception("User not valid")

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

            If Not String.IsNullOrEmpty(ClientID) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@ClientID", SqlDbType.NVarChar)).Value = ClientID

            ds = Me.GetDataSetFromCommand(cmdToExecute)

            If ds IsNot Nothing Then
                If String.IsNullOrEmpty(ClientID) Then
                    ' Without ClientID, the table positions are 0 permissions, 1 reports, 2
                    ' discounts, 3 rates, 4 discount reasons, 5 application access, 6 report
                    ' access, and each is guarded by Tables.Count.
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            Permissions = ConvertToList(Of Permission)(ds.Tables(0))
                            bRes = True
                        End If
                        ' Here bRes becomes True as soon as table 1, 2 or 3 exists, even with no
                        ' rows. For example, a DataSet with two empty tables returns True with no
                        ' list assigned. Tables 4 to 6 never change the result.
                        If ds.Tables.Count > 1 Then
                            If ds.Tables(1).Rows.Count > 0 Then Reports = ConvertToList(Of Report)(ds.Tables(1))
                            bRes = True
                        End If
                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then Discounts = ConvertToList(Of Discount)(ds.Tables(2))
                            bRes = True
                        End If
                        If ds.Tables.Count > 3 Then
                            If ds.Tables(3).Rows.Count > 0 Then Rates = ConvertToList(Of Rate)(ds.Tables(3))
                            bRes = True
                        End If
                        If ds.Tables.Count > 4 Then
                            If ds.Tables(4).Rows.Count > 0 Then DiscountReasons = ConvertToList(Of DiscountReason)(ds.Tables(4))
                        End If
                        If ds.Tables.Count > 5 Then
                            If ds.Tables(5).Rows.Count > 0 Then UserAccessApplications = ConvertToList(Of UserAccess)(ds.Tables(5))
                        End If
                        If ds.Tables.Count > 6 Then
                            If ds.Tables(6).Rows.Count > 0 Then UserAccessReports = ConvertToList(Of UserAccess)(ds.Tables(6))
                        End If
                    End If
                Else
                    ' The ClientID branch has no Tables.Count check, so the procedure is expected
                    ' to return at least two tables. The rule is the same as the profile version:
                    ' True if discounts or discount reasons have rows.
                    If ds.Tables(0).Rows.Count > 0 Then
                        Discounts = ConvertToList(Of Discount)(ds.Tables(0))
                        bRes = True
                    End If
                    If ds.Tables(1).Rows.Count > 0 Then
                        DiscountReasons = ConvertToList(Of DiscountReason)(ds.Tables(1))
                        bRes = True
                    End If

                End If


            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrievePermissionsByUserProfile"), ex)
            bRes = False
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Runs the same procedure as RetrieveAdditionalPermissionAndReportsByUserID, but the helper
    ''' maps the result straight to a List(Of Permission). It rethrows on error rather than
    ''' returning False.
    ''' </summary>
    Public Function RetrieveAdditionalPermissionByUserID(ByVal UserID As Integer) As List(Of Permission)
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.RetrievePermissionByUserID")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            If UserID = -1 Then Throw New Exception("UserProfile not valid")

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

            Dim lstRes = Me.GetListFromCommand(cmdToExecute)
            Return lstRes
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrievePermissionsByUserID"), ex)
            Throw
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing

        End Try
    End Function

    Public Function AddUpdateOrDeletePermission(ByVal Permission As Permission, ByVal User As User, ByVal Action As Integer) As Boolean
        Dim bRes As Boolean
        Dim lngErrNum As Integer
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.AddUpdateOrDeletePermissions")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = User.CreatedBy

            ' Each field is sent only when it is non-empty as text, and PermissionParentID uses -1
            ' as its "not set" sentinel. An omitted field is simply absent from the call.
            If Not String.IsNullOrEmpty(Permission.PermissionID) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionID", SqlDbType.Int)).Value = Permission.PermissionID
            If Not String.IsNullOrEmpty(Permission.ApplicationID) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@ApplicationID", SqlDbType.Int)).Value = Permission.ApplicationID
            If Not String.IsNullOrEmpty(Permission.PermissionName) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionName", SqlDbType.NVarChar)).Value = Permission.PermissionName
            If Not String.IsNullOrEmpty(Permission.PermissionDesc) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionDesc", SqlDbType.NVarChar)).Value = Permission.PermissionDesc
            If Permission.PermissionParentID <> -1 Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionParentID", SqlDbType.Int)).Value = Permission.PermissionParentID
            If Not String.IsNullOrEmpty(Permission.IsCategory) Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@IsCategory", SqlDbType.Bit)).Value = Permission.IsCategory


            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action

            ' Both outputs are filled by the procedure and read only after GetDataSetFromCommand
            ' has run.
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            ds = Me.GetDataSetFromCommand(cmdToExecute)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Row 0 of table 0 carries the procedure's error report. ErrorNumber 0
                        ' means no error, and any other value logs every error column and returns
                        ' False.
                        lngErrNum = ds.Tables(0).Rows(0)("ErrorNumber")
                        If lngErrNum = 0 Then

                            If cmdToExecute.Parameters.Contains("@RowCount") Then
                                ' Success needs at least one affected row. For example, updating a
                                ' PermissionID that matches nothing gives @RowCount = 0, a
                                ' warning, and a False result even though no error occurred.
                                If CInt(cmdToExecute.Parameters("@RowCount").Value) > 0 Then
                                    bRes = True
                                    ' Only the insert action reads back the generated key.
                                    If Action = 1 Then
                                        If cmdToExecute.Parameters.Contains("@Identity") Then
                                            Permission.PermissionID = cmdToExecute.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    bRes = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            bRes = False
                            _log.Error(String.Format("An error ocurred on method {0}, UserDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeletePermission", ds.Tables(0).Rows(0)("ErrorNumber"), ds.Tables(0).Rows(0)("ErrorSeverity"), ds.Tables(0).Rows(0)("ErrorState"), ds.Tables(0).Rows(0)("ErrorProcedure"), ds.Tables(0).Rows(0)("ErrorLine"), ds.Tables(0).Rows(0)("ErrorMessage")))
                        End If
                    Else
                        ' Each malformed result shape is logged and returns False, while
                        ' exceptions are rethrown. Callers must handle both outcomes.
                        bRes = False
                        _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeletePermission"))
                    End If
                Else
                    bRes = False
                    _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeletePermission"))
                End If
            Else
                bRes = False
                _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS variable is nothing", "AddUpdateOrDeletePermission"))
            End If
            Return bRes
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "AddUpdateOrDeletePermission"), ex)
            Throw
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing

            If ds IsNot Nothing Then ds.Dispose()
            ds = Nothing

        End Try

    End Function

    Public Function AddUpdateOrDeleteUserAdditionalPermissions(ByVal UserID As Integer, ByVal PermissionID As Integer, ByVal AccessLevel As Integer, ByVal User As User, ByVal Action As Integer) As Boolean
        Dim bRes As Boolean
        Dim lngErrNum As Integer
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            cmdToExecute = New SqlClient.SqlCommand("syst.AddUpdateOrDeleteUserProfilePermissionsAdditionals")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            ' User.CreatedBy is read before the Try body goes further, so a Nothing User ends in
            ' the Catch, which logs and rethrows.
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = User.CreatedBy
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@AccessLevel", SqlDbType.Int)).Value = AccessLevel

            If PermissionID <> -1 Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PermissionID", SqlDbType.Int)).Value = PermissionID

            If UserID <> -1 Then cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action

            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdToExecute.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' The result is judged exactly as in AddUpdateOrDeletePermission: an error row in
            ' table 0, then @RowCount > 0 for success.
            ds = Me.GetDataSetFromCommand(cmdToExecute)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        lngErrNum = ds.Tables(0).Rows(0)("ErrorNumber")
                        If lngErrNum = 0 Then

                            If cmdToExecute.Parameters.Contains("@RowCount") Then
                                ' For example, deleting an access entry that no longer exists
                                ' returns ErrorNumber 0 with @RowCount 0, which gives a warning
                                ' and False.
                                If CInt(cmdToExecute.Parameters("@RowCount").Value) > 0 Then
                                    bRes = True
                                    If Action = 1 Then
                                        If cmdToExecute.Parameters.Contains("@Identity") Then
                                        End If
                                    End If
                                Else
                                    bRes = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            bRes = False
                            _log.Error(String.Format("An error ocurred on method {0}, UserDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteAdditionalPermission", ds.Tables(0).Rows(0)("ErrorNumber"), ds.Tables(0).Rows(0)("ErrorSeverity"), ds.Tables(0).Rows(0)("ErrorState"), ds.Tables(0).Rows(0)("ErrorProcedure"), ds.Tables(0).Rows(0)("ErrorLine"), ds.Tables(0).Rows(0)("ErrorMessage")))
                        End If
                    Else
                        bRes = False
                        _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteAdditionalPermission"))
                    End If
                Else
                    bRes = False
                    _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteAdditionalPermission"))
                End If
            Else
                bRes = False
                _log.Error(String.Format("An error ocurred on method {0}, UserDAL. DS variable is nothing", "AddUpdateOrDeleteAdditionalPermission"))
            End If
            Return bRes
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, UserDAL.", "AddUpdateOrDeleteAdditionalPermission"), ex)
            ' Exceptions propagate to the caller after logging, so a False result means only that
            ' the procedure reported an error, affected no rows, or returned no usable error row.
            Throw
        Finally
            If cmdToExecute IsNot Nothing Then cmdToExecute.Dispose()
            cmdToExecute = Nothing

            If ds IsNot Nothing Then ds.Dispose()
            ds = Nothing

        End Try

    End Function


End Class
End Namespace
