' Reads and writes parking access groups through stored procedures in the prk schema, building
' each SqlCommand here and running it through the inherited GenericDALv2 helpers.
' RetrieveAccessGroups either lists groups for the configured property or loads one group together
' with its devices from a second result table. AddUpdateOrDeleteAccessGroup sends the group, plus
' a table-valued device list built by CreateDeviceList, and reads a status row and output
' parameters back. IsDeviceInContractParkerAccessGroups turns one scalar into a Boolean. Each
' method that builds a command logs and rethrows any exception and disposes the command in
' Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class AccessGroupDAL
    Inherits GenericDALv2(Of AccessGroup)
    ' Gather all Access Groups for a property
    Public Function RetrieveAccessGroups(Optional ByVal AccessGroupID As Integer = -1,
                                         Optional ByVal ConnectionString As String = "",
                                         Optional ByVal conn As SqlConnection = Nothing) As List(Of AccessGroup)
        ' comm starts as Nothing so the Finally block can tell whether a command was created and
        ' needs disposing.
        Dim comm As SqlCommand = Nothing
        ' On the list path, result is never assigned when no data set or no table comes back, so
        ' the method then returns Nothing rather than an empty list.
        Dim result As List(Of AccessGroup)
        Try
            comm = New SqlCommand("prk.RetrieveAccessGroups")
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Clear()
            Dim DS As DataSet
            ' The default -1 selects the list path; any other value loads only that group and its
            ' devices.
            If AccessGroupID.Equals(-1) Then
                ' _PropertyID is reloaded from configuration on each call, falling back to "1"; a
                ' setting of "4" adds @PropertyID = 4, while "1" sends no @PropertyID at all.
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    comm.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                ' A non-empty ConnectionString takes precedence over conn; conn is attached only
                ' when no string is given, and with neither the command reaches
                ' GetDataSetFromCommand with no connection set here.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    DS = MyBase.GetDataSetFromCommand(comm, ConnectionString)
                Else
                    If conn IsNot Nothing Then
                        comm.Connection = conn
                    End If
                    DS = MyBase.GetDataSetFromCommand(comm)
                End If

                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        ' ConvertToList maps each row of the first table to an AccessGroup.
                        result = ConnectionHelper.ConvertToList(Of AccessGroup)(DS.Tables(0))
                    End If
                End If
            Else
                ' Gather info from a specific access group and its corresponding devices
                result = New List(Of AccessGroup)
                Dim aGroup As New AccessGroup
                ' This path sends no @PropertyID; the group is selected by its ID alone.
                comm.Parameters.Add(New SqlParameter("@AccessGroupID", SqlDbType.Int)).Value = AccessGroupID
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    DS = MyBase.GetDataSetFromCommand(comm, ConnectionString)
                Else
                    If conn IsNot Nothing Then
                        comm.Connection = conn
                    End If
                    DS = MyBase.GetDataSetFromCommand(comm)
                End If
                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' Only the first mapped row is kept, so several rows still yield one
                            ' group; with zero rows the returned list is empty, not Nothing.
                            aGroup = ConnectionHelper.ConvertToList(Of AccessGroup)(DS.Tables(0))(0)
                            ' Devices are filled only when the procedure returns a second table.
                            If DS.Tables.Count > 1 Then
                                aGroup.Devices = ConnectionHelper.ConvertToList(Of Device)(DS.Tables(1))
                            End If
                            result.Add(aGroup)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and rethrown with its original stack, so a failed query
            ' reaches the caller as an exception.
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAccessGroups"), ex)
            result = Nothing
            Throw
        Finally
            ' Disposing in Finally releases the command on success and failure alike.
            If comm IsNot Nothing Then
                comm.Dispose()
            End If
            comm = Nothing
        End Try
        Return result

    End Function

    ' Add, update or delete an access group
    Public Function AddUpdateOrDeleteAccessGroup(ByRef AccessGroup As AccessGroup,
                                    ByVal Action As Integer,
                                    ByVal UserName As String) As Boolean

        ' result stays False unless the status row reports no error and @RowCount is above 0.
        Dim result As Boolean
        Dim aComm As SqlCommand = Nothing
        Dim DS As DataSet = Nothing

        Try
            aComm = New SqlCommand("prk.AddUpdateOrDeleteAccessGroups")
            aComm.CommandType = CommandType.StoredProcedure
            ' ID and description go with every Action value.
            aComm.Parameters.Add(New SqlParameter("@AccessGroupID", SqlDbType.Int)).Value = AccessGroup.AccessGroupID
            aComm.Parameters.Add(New SqlParameter("@AccessGroupDesc", SqlDbType.NVarChar)).Value = AccessGroup.AccessGroupDesc

            ' Action 3 sends no device list and no property ID; any other value sends the list and
            ' applies the same greater-than-1 rule for @PropertyID.
            If (Action <> 3) Then
                ' The whole device membership travels in one table-valued parameter built by
                ' CreateDeviceList.
                aComm.Parameters.Add(New SqlParameter("@DevicesList", SqlDbType.Structured)).Value = CreateDeviceList(AccessGroup)
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    aComm.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If
            aComm.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' @RowCount and @Identity are output parameters, read back after GetDataSetFromCommand
            ' has run the procedure.
            aComm.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            aComm.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            aComm.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            DS = GetDataSetFromCommand(aComm)

            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The first row of table 0 is a status row; ErrorNumber 0 means success,
                        ' and any other value is logged with its severity, state, procedure, line
                        ' and message columns and returns False.
                        Dim _errorNumber As Integer = DS.Tables(0).Rows(0)("ErrorNumber")
                        If _errorNumber = 0 Then
                            If aComm.Parameters.Contains("@RowCount") Then
                                ' A zero @RowCount with no error is logged only as a warning, yet
                                ' still returns False.
                                If aComm.Parameters("@RowCount").Value > 0 Then
                                    result = True
                                    ' For Action 1 the @Identity output is copied into
                                    ' AccessGroupID, so a group sent with ID 0 comes back carrying
                                    ' the value the procedure returned.
                                    If Action = 1 Then
                                        If aComm.Parameters.Contains("@Identity") Then
                                            AccessGroup.AccessGroupID = aComm.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    result = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            result = False
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                             "AddUpdateOrDeleteAccessGroup",
                             DS.Tables(0).Rows(0)("ErrorNumber"),
                             DS.Tables(0).Rows(0)("ErrorSeverity"),
                             DS.Tables(0).Rows(0)("ErrorState"),
                             DS.Tables(0).Rows(0)("ErrorProcedure"),
                             DS.Tables(0).Rows(0)("ErrorLine"),
                             DS.Tables(0).Rows(0)("ErrorMessage")))
                        End If
                    Else
                        ' A missing status row, table or data set returns False after logging
                        ' instead of throwing.
                        result = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteAccessGroup"))
                    End If
                Else
                    result = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteAccessGroup"))
                End If
            Else
                result = False
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "AddUpdateOrDeleteAccessGroup"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddUpdateOrDeleteAccessGroup"), ex)
            result = False
            Throw
        Finally
            If aComm IsNot Nothing Then
                aComm.Dispose()
            End If
            aComm = Nothing
            ' The data set is disposed here because nothing taken from it is returned.
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        Return result
    End Function

    ' Check if a device is part of the contract parker's access group
    Public Function IsDeviceInContractParkerAccessGroups(ByVal ContractParkerID As Int64,
                                                         ByVal DeviceID As Integer,
                                                         Optional ByVal ConnectionString As String = "") As Boolean
        Dim result As Boolean = False
        Dim comm As SqlCommand = Nothing
        Try
            comm = New SqlCommand("prk.IsDeviceInContractParkerAccessGroups")
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Clear()
            ' These parameters infer their SQL type from the value, so ContractParkerID goes as
            ' bigint and DeviceID as int.
            comm.Parameters.Add(New SqlParameter("@ContractParkerID", ContractParkerID))
            comm.Parameters.Add(New SqlParameter("@DeviceID", DeviceID))
            ' ConnectionString is passed even when empty; GetValueFromCommand decides the
            ' connection, and its scalar is converted implicitly to Boolean.
            result = MyBase.GetValueFromCommand(comm, ConnectionString)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "IsDeviceInContractParkerAccessGroups"), ex)
            Throw
        Finally
            If comm IsNot Nothing Then
                comm.Dispose()
            End If
            comm = Nothing
        End Try
        Return result

    End Function

    ' Create a DT with the list of devices associated to an access group
    Private Function CreateDeviceList(ByVal accessgroup As AccessGroup) As DataTable
        ' Table-valued parameters match columns by position, so AccessGroupID must stay at index 0
        ' and DeviceID at index 1.
        Dim dt As New DataTable("temp")
        Dim dc1 As New DataColumn("AccessGroupID", System.Type.GetType("System.Int32"))
        Dim dc2 As New DataColumn("DeviceID", System.Type.GetType("System.Int32"))

        dt.Columns.Add(dc1)
        dt.Columns.Add(dc2)

        ' A group whose Devices is Nothing yields an empty two-column table, not Nothing.
        If accessgroup.Devices IsNot Nothing Then
            For Each item In accessgroup.Devices
                Dim dr As DataRow
                dr = dt.NewRow()
                ' Each row repeats the group's ID: group 7 with devices 3 and 5 gives rows (7, 3)
                ' and (7, 5).
                dr(0) = accessgroup.AccessGroupID
                dr(1) = item.DeviceID
                dt.Rows.Add(dr)
            Next
        End If

        Return dt
    End Function
End Class
End Namespace
