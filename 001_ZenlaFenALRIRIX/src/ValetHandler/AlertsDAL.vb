' Wraps a set of SQL Server stored procedures for alerts, alert recipients and alert log entries.
' Each method builds its SqlCommand by hand and hands it to the inherited GenericDALv2 helpers to
' run. Reads go through GetListFromCommand and return a list of Alert or AlertLogEntry. Writes go
' through GetValueFromCommand and turn its returned text into a Boolean. Several methods read the
' PropertyID setting into the shared _PropertyID field just before use, overwriting it on every
' call. Each method disposes its command in Finally, and failures are logged through _log and then
' either rethrown or turned into Nothing or False, depending on the method.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.ALRIRIX.DALCollection
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler

    ''' <summary>
    ''' The class is typed over Alert, so the untyped GetListFromCommand calls return alerts, while
    ''' the log query names AlertLogEntry explicitly.
    ''' </summary>
    Public Class AlertsDAL
        Inherits GenericDALv2(Of Alert)

        ''' <summary>
        ''' Runs val.RetrieveAlertsToBeSend with no parameters. A caller may pass a connection to
        ''' reuse; otherwise the command's connection is left unset. On any exception the error is
        ''' logged and Nothing is returned, so callers must tell Nothing (failure) apart from an
        ''' empty list.
        ''' </summary>
        Public Function RetrieveAlertsToBeSend(Optional conn As SqlConnection = Nothing) As List(Of Alert)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.RetrieveAlertsToBeSend")
                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If
                cmd.CommandType = CommandType.StoredProcedure
                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetreiveAlertsToBeSent"}, ValetHandler.", ex)
                Return Nothing
            Finally
                ' Disposal runs whether the call returned a list or failed, and cmd can still be
                ' Nothing here if the constructor threw.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Sends one recipient change for an alert to syst.AddUpdateOrDeleteAlerts_Recipients, with
        ''' Action choosing what the procedure does. The Integer result is converted to the Boolean
        ''' return: a returned "0" sets -1, which becomes True, and any other value sets 0, which
        ''' becomes False.
        ''' </summary>
        Public Function AddOrDeleteAlertRecipient(AlertId As Integer, RecipientId As Integer, Action As Integer, Username As String) As Boolean
            Dim result As Integer
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("syst.AddUpdateOrDeleteAlerts_Recipients")
                cmd.Parameters.Add(New SqlParameter("@AlertId", SqlDbType.Int)).Value = AlertId
                cmd.Parameters.Add(New SqlParameter("@RecipientId", SqlDbType.Int)).Value = RecipientId
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = Username
                ' @Identity and @RowCount are output parameters the procedure must declare; their
                ' values are never read back here, and only the scalar result is checked.
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction =
                ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction =
                ParameterDirection.Output
                cmd.CommandType = CommandType.StoredProcedure
                If GetValueFromCommand(cmd) = "0" Then
                    'good
                    result = -1
                Else
                    result = 0
                End If


            Catch ex As Exception
                _log.Error($"An error ocurred on method {"AddOrDeleteAlertRecipient"}, SystemHandler.", ex)
                result = 0
                ' The exception is rethrown after logging, so the caller sees the failure instead
                ' of receiving a False return.
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return result
        End Function

        Public Function AddOrDeleteAlertLogEntry(AlertLogEntry As AlertLogEntry, Action As Integer) As Boolean
            Dim result As Integer
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("[syst].[AddUpdateOrDeleteAlerts_Log]")
                If Action <> 1 Then 'if not an INSERT action
                    cmd.Parameters.Add(New SqlParameter("@AlertLogID", SqlDbType.BigInt)).Value =
                        AlertLogEntry.AlertLogId 'This is needed only for DELETE or UPDATE actions
                End If
                cmd.Parameters.Add(New SqlParameter("@AlertID", SqlDbType.Int)).Value = AlertLogEntry.AlertId
                cmd.Parameters.Add(New SqlParameter("@ByEmail", SqlDbType.Bit)).Value = AlertLogEntry.ByEmail
                cmd.Parameters.Add(New SqlParameter("@BySMS", SqlDbType.Bit)).Value = AlertLogEntry.BySMS
                cmd.Parameters.Add(New SqlParameter("@ByOnScreen", SqlDbType.Bit)).Value = AlertLogEntry.ByOnScreen
                cmd.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = AlertLogEntry.IsActive
                cmd.Parameters.Add(New SqlParameter("@RecipientList", SqlDbType.NVarChar)).Value =
                    AlertLogEntry.RecipientList
                cmd.Parameters.Add(New SqlParameter("@RegisteredValue", SqlDbType.Decimal)).Value =
                    AlertLogEntry.RegisteredValue
                cmd.Parameters.Add(New SqlParameter("@SendDateTime", SqlDbType.DateTime)).Value =
                    AlertLogEntry.SendDateTime
                cmd.Parameters.Add(New SqlParameter("@SendText", SqlDbType.NVarChar)).Value = AlertLogEntry.SendText
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' The username recorded with log changes is fixed to this literal rather than
                ' taken from the caller.
                cmd.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = "BRAMEVEX Alert Monitor"
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction =
                    ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction =
                    ParameterDirection.Output
                cmd.CommandType = CommandType.StoredProcedure
                ' Same mapping as the other writes: "0" gives True, anything else gives False.
                If GetValueFromCommand(cmd) = "0" Then
                    'good
                    result = -1
                Else
                    result = 0
                End If


            Catch ex As Exception
                _log.Error($"An error ocurred on method {"AddOrDeleteAlertLogEntry"}, SystemHandler.",
                           ex)
                result = 0
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return result
        End Function

        Public Function AddOrDeleteAlert(Alert As Alert, Action As Integer, Username As String,
                                         Optional UpdateSendDateTimes As Boolean = False) As Boolean
            Dim result As Integer
            Dim cmd As SqlCommand
            Dim ds As DataSet
            Try

                cmd = New SqlCommand("[syst].[AddUpdateOrDeleteAlerts]")
                If Action <> 1 Then 'if not an INSERT action
                    cmd.Parameters.Add(New SqlParameter("@AlertID", SqlDbType.Int)).Value = Alert.AlertID 'This is needed only for DELETE or UPDATE actions
                End If
                cmd.Parameters.Add(New SqlParameter("@AlertName", SqlDbType.NVarChar)).Value = Alert.AlertName
                cmd.Parameters.Add(New SqlParameter("@AlertDescription", SqlDbType.NVarChar)).Value =
                Alert.AlertDescription
                cmd.Parameters.Add(New SqlParameter("@ValueToCompare", SqlDbType.Decimal)).Value =
                Alert.ValueToCompare
                cmd.Parameters.Add(New SqlParameter("@Operator", SqlDbType.NVarChar)).Value = Alert.Operator
                cmd.Parameters.Add(New SqlParameter("@CurrentValue", SqlDbType.Decimal)).Value = Alert.CurrentValue
                cmd.Parameters.Add(New SqlParameter("@IsByEmail", SqlDbType.Bit)).Value = Alert.IsByEmail
                cmd.Parameters.Add(New SqlParameter("@IsBySMS", SqlDbType.Bit)).Value = Alert.IsBySMS
                cmd.Parameters.Add(New SqlParameter("@IsOnScreen", SqlDbType.Bit)).Value = Alert.IsOnScreen
                ' The creation time is stamped from the local clock on every call, whatever the
                ' Action, so the value sent never comes from the Alert object.
                cmd.Parameters.Add(New SqlParameter("@CreationDatetime", SqlDbType.DateTime)).Value = DateTime.Now
                cmd.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = Alert.IsActive
                ' LastSendDatetime and NextSendDatetime are sent only when UpdateSendDateTimes is
                ' True. The same flag is also passed as @UpdateSendDateTimes, so a plain edit
                ' leaves both datetime parameters out of the call.
                If UpdateSendDateTimes Then
                    cmd.Parameters.Add(New SqlParameter("@LastSendDatetime", SqlDbType.DateTime)).Value =
                    Alert.LastSendDatetime
                    cmd.Parameters.Add(New SqlParameter("@NextSendDatetime", SqlDbType.DateTime)).Value =
                    Alert.NextSendDatetime
                End If
                cmd.Parameters.Add(New SqlParameter("@MinutesToNextAlert", SqlDbType.Int)).Value =
                Alert.MinutesToNextAlert
                ' A Nothing ModuleId is sent as an empty string instead of a null.
                cmd.Parameters.Add(New SqlParameter("@ModuleId", SqlDbType.NVarChar)).Value =
                    IIf(Alert.ModuleId Is Nothing, "", Alert.ModuleId)
                cmd.Parameters.Add(New SqlParameter("@ApplicationID", SqlDbType.Int)).Value = Alert.ApplicationID
                cmd.Parameters.Add(New SqlParameter("@TemplateID", SqlDbType.Int)).Value = Alert.TemplateID
                cmd.Parameters.Add(New SqlParameter("@UpdateSendDateTimes", SqlDbType.Bit)).Value =
                UpdateSendDateTimes
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = Username
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction =
                    ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction =
                    ParameterDirection.Output

                ' PropertyID comes from configuration, with "1" as the default. @PropertyID is
                ' added only when the value is above 1, so with the default or a setting of 1 the
                ' procedure receives no property parameter. Example: a setting of 3 sends
                ' @PropertyID = 3.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.Parameters.Add(New SqlParameter("@AlertTypeID", SqlDbType.Int)).Value = Alert.AlertTypeID
                'HoursToCheck and 'HoursOrDays' added to DB 10-20-2023
                cmd.Parameters.Add(New SqlParameter("@HoursToCheck", SqlDbType.Int)).Value = Alert.HoursToCheck
                cmd.Parameters.Add(New SqlParameter("@HoursOrDays", SqlDbType.NVarChar)).Value = Alert.HoursOrDays
                cmd.CommandType = CommandType.StoredProcedure
                If GetValueFromCommand(cmd) = "0" Then
                    'good
                    result = -1
                Else
                    result = 0
                End If


            Catch ex As Exception
                _log.Error($"An error ocurred on method {"AddOrDeleteAlertLogEntry"}, SystemHandler.",
                           ex)
                result = 0
                ' Rethrown after logging, like the other write methods except
                ' UpdateAlertsTicketSend.
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return result
        End Function

        Public Function RetreiveAlerts(Optional ModuleId As String = "", Optional AlertID As Integer = -1) As List(Of Alert)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("syst.RetrieveAlerts")
                If ModuleId <> "" Then
                    cmd.Parameters.Add(New SqlParameter("@ModuleId", SqlDbType.NVarChar)).Value = ModuleId
                End If
                If Not AlertID.Equals(-1) Then
                    cmd.Parameters.Add(New SqlParameter("@AlertID", SqlDbType.Int)).Value = AlertID
                End If
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.CommandType = CommandType.StoredProcedure
                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetreiveAlertsToBeSent"}, ValetHandler.", ex)
                Return Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Loads alert log entries, with -1 meaning "no filter" for AlertLogID and RecipientID.
        ''' ByOnScreen and IsActive are always sent, so a call with no arguments still passes False
        ''' for both.
        ''' </summary>
        Public Function RetrieveAlertLogs(Optional AlertLogID As Integer = -1, Optional ByOnScreen As Boolean = False,
                                          Optional RecipientID As Integer = -1,
                                          Optional IsActive As Boolean = False) As List(Of AlertLogEntry)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("[syst].[RetrieveAlerts_Log]")
                If Not AlertLogID.Equals(-1) Then
                    cmd.Parameters.Add(New SqlParameter("@AlertLogID", SqlDbType.Int)).Value = AlertLogID
                End If
                If Not RecipientID.Equals(-1) Then
                    cmd.Parameters.Add(New SqlParameter("@RecipientID", SqlDbType.Int)).Value = RecipientID
                End If
                cmd.Parameters.Add(New SqlParameter("@ByOnScreen", SqlDbType.Bit)).Value = ByOnScreen
                cmd.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = IsActive
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.CommandType = CommandType.StoredProcedure
                ' Passes AlertLogEntry explicitly so rows are mapped to log entries rather than to
                ' the class's Alert type.
                Return GetListFromCommand(Of AlertLogEntry)(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetrieveAlertLogs"}, ValetHandler.", ex)
                Return Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function
        'This function added 3/17/2024 jira ADMS-4670
        Public Function UpdateAlertsTicketSend(TicketNumber As String, ParkingTransID As Long, AlertId As Integer, AlertTypeId As Integer) As Boolean
            ' Records a ticket notification for an alert against a parking transaction through
            ' syst.UpdateAlertsTicketSent. Here a returned "0" sets 0 (False) and any other value
            ' sets -1 (True). Exceptions are logged and swallowed, so the method returns False
            ' instead of throwing.
            Dim conn As SqlConnection = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim result As Integer
            Try
                cmd = New SqlCommand("[syst].[UpdateAlertsTicketSent]")
                cmd.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value =
                TicketNumber
                cmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value =
                ParkingTransID
                cmd.Parameters.Add(New SqlParameter("@AlertId", SqlDbType.Int)).Value =
                AlertId
                cmd.Parameters.Add(New SqlParameter("@AlertTypeId", SqlDbType.Int)).Value =
                AlertTypeId
                cmd.CommandType = CommandType.StoredProcedure
                If GetValueFromCommand(cmd) = "0" Then
                    result = 0
                Else
                    result = -1
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"UpdateAlertsTicketSend"}, AlertsDal.", ex)
                result = 0
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return result
        End Function
    End Class
End Namespace
