Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient
Imports System.Reflection

Namespace SystemHandler
    ''' <summary>
    ''' Reads and saves the schedules of background service tasks through the syst stored
    ''' procedures, using the data-set helpers of GenericDALv2.
    ''' </summary>
    Public Class ServiceConfigurationDAL
        Inherits GenericDALv2(Of ServiceConfiguration)

#Region "Methods"
        ''' <summary>
        ''' Run the stored procedures that retrieves service configurations
        ''' </summary>
        ''' <returns>List of ServiceConfiguration objects retrieved</returns>
        Public Function RetrieveServiceConfiguration(Optional conn As SqlConnection = Nothing, Optional conn_string As String = "") As List(Of ServiceConfiguration)
            ' Both locals start as Nothing so the Finally block disposes only what was actually
            ' created.
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try
                cmd = New SqlCommand("syst.[RetrieveServiceScheduleConfiguration]")
                ' A caller-supplied connection is attached to the command. This method never
                ' disposes that connection, so the caller keeps ownership of it.
                If conn IsNot Nothing Then cmd.Connection = conn
                cmd.CommandType = CommandType.StoredProcedure

                ' With a connection string, the two-argument helper overload runs the command;
                ' otherwise the one-argument overload runs it.
                If (Not String.IsNullOrEmpty(conn_string)) Then
                    _log.Info("Not String.IsNullOrEmpty(conn_string)")
                    DS = MyBase.GetDataSetFromCommand(cmd, conn_string)
                Else
                    DS = MyBase.GetDataSetFromCommand(cmd)
                End If
                If DS IsNot Nothing AndAlso DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The list is built from the table here, before the Finally block disposes
                        ' the data set.
                        Dim _list As List(Of ServiceConfiguration) = ConnectionHelper.ConvertToList(Of ServiceConfiguration)(DS.Tables(0))
                        Return _list
                    Else
                        ' An empty first table gives Nothing rather than an empty list, so callers
                        ' must test for Nothing before iterating.
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error Ocurred. {0} - {1}", [MethodBase].GetCurrentMethod().ReflectedType.FullName, [MethodBase].GetCurrentMethod().Name), ex)
                ' Errors are logged and swallowed, so Nothing can mean either a failure or no
                ' configured schedules.
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Wraps one configuration in a one-item list so that both entry points share the same
        ''' checks and result rules.
        ''' </summary>
        Public Function UpdateServiceConfiguration(ServiceConfig As ServiceConfiguration, Action As Enums.Actions, UserName As String, ByRef ErrorID As Integer, Optional conn As SqlConnection = Nothing) As Boolean
            ' The one-item list is passed with the same Action, UserName, ErrorID and connection
            ' as this call.
            Dim ServicesConfigs As New List(Of ServiceConfiguration)
            Try
                ServicesConfigs.Add(ServiceConfig)

                ' ErrorID goes through ByRef, but UpdateServicesConfiguration never assigns it, so
                ' it keeps the caller's value.
                Return UpdateServicesConfiguration(ServicesConfigs, Action, UserName, ErrorID, conn)
            Catch ex As Exception
                ' No Return follows in this path, so the function ends with the Boolean default,
                ' False, after logging.
                _log.Error(String.Format("An error Ocurred. {0} - {1}", [MethodBase].GetCurrentMethod().ReflectedType.FullName, [MethodBase].GetCurrentMethod().Name), ex)
            Finally
                ServicesConfigs = Nothing
            End Try
        End Function

        Public Function UpdateServicesConfiguration(ServicesConfigs As List(Of ServiceConfiguration), Action As Enums.Actions, UserName As String, ByRef ErrorID As Integer, Optional conn As SqlConnection = Nothing) As Boolean
            Dim bSuccess As Boolean = True
            Dim bSuccC As Boolean = True
            Dim _ErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Try
                For Each item In ServicesConfigs
                    ' With a caller connection, every item's command runs on that one connection;
                    ' otherwise the base helper supplies the connection for each call.
                    cmd = New SqlCommand("syst.AddUpdateServiceScheduleConfiguration")
                    If conn IsNot Nothing Then cmd.Connection = conn
                    cmd.Parameters.Add(New SqlParameter("@TaskID", SqlDbType.NVarChar)).Value = item.TaskID
                    ' DateTime is the SQL Server datetime type, so StartDateTime must lie within
                    ' that type's range.
                    cmd.Parameters.Add(New SqlParameter("@StartDateTime", SqlDbType.DateTime)).Value = item.StartDateTime
                    cmd.Parameters.Add(New SqlParameter("@IsEnabled", SqlDbType.Bit)).Value = item.IsEnabled
                    cmd.Parameters.Add(New SqlParameter("@IsDaily", SqlDbType.Bit)).Value = item.IsDaily
                    ' TinyInt parameters hold 0 to 255, so EveryXMinutes, EveryXDays, EveryXWeeks,
                    ' EveryXMonths and MonthDay must stay within that range.
                    cmd.Parameters.Add(New SqlParameter("@EveryXMinutes", SqlDbType.TinyInt)).Value = item.EveryXMinutes
                    cmd.Parameters.Add(New SqlParameter("@EveryXDays", SqlDbType.TinyInt)).Value = item.EveryXDays
                    cmd.Parameters.Add(New SqlParameter("@IsWeekly", SqlDbType.Bit)).Value = item.IsWeekly
                    cmd.Parameters.Add(New SqlParameter("@EveryXWeeks", SqlDbType.TinyInt)).Value = item.EveryXWeeks
                    cmd.Parameters.Add(New SqlParameter("@OnSunday", SqlDbType.Bit)).Value = item.OnSunday
                    cmd.Parameters.Add(New SqlParameter("@OnMonday", SqlDbType.Bit)).Value = item.OnMonday
                    cmd.Parameters.Add(New SqlParameter("@OnTuesday", SqlDbType.Bit)).Value = item.OnTuesday
                    cmd.Parameters.Add(New SqlParameter("@OnWednesday", SqlDbType.Bit)).Value = item.OnWednesday
                    cmd.Parameters.Add(New SqlParameter("@OnThursday", SqlDbType.Bit)).Value = item.OnThursday
                    cmd.Parameters.Add(New SqlParameter("@OnFriday", SqlDbType.Bit)).Value = item.OnFriday
                    cmd.Parameters.Add(New SqlParameter("@OnSaturday", SqlDbType.Bit)).Value = item.OnSaturday
                    cmd.Parameters.Add(New SqlParameter("@IsMonthly", SqlDbType.Bit)).Value = item.IsMonthly
                    cmd.Parameters.Add(New SqlParameter("@EveryXMonths", SqlDbType.TinyInt)).Value = item.EveryXMonths
                    cmd.Parameters.Add(New SqlParameter("@MonthDay", SqlDbType.TinyInt)).Value = item.MonthDay
                    ' Action and UserName are the same for every item in the batch.
                    cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                    cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                    cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                    cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                    ' The property is read from configuration for every item and defaults to "1".
                    ' @PropertyID is only sent for values above 1.
                    _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")

                    ' Example: with no PropertyID setting, the default is "1" and no parameter is
                    ' sent; with a setting of "3", @PropertyID = 3 is sent.
                    If _PropertyID > 1 Then
                        cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Each call replaces DS, so only the latest item's result is checked and held.
                    DS = MyBase.GetDataSetFromCommand(cmd)

                    If DS IsNot Nothing Then
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                ' The first row of the first table carries the procedure's error
                                ' fields; ErrorNumber 0 means success.
                                _ErrorNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                                If _ErrorNumber = 0 Then
                                    If cmd.Parameters.Contains("@RowCount") Then
                                        ' A NULL @RowCount is read as -1, so NULL, 0 and negative
                                        ' counts all mark the batch as failed. For example, NULL
                                        ' gives -1, which is not above 0, so bSuccC becomes False.
                                        If Not CInt(IIf(cmd.Parameters("@RowCount").Value.Equals(DBNull.Value), -1, cmd.Parameters("@RowCount").Value)) <= 0 Then
                                            ' bSuccess stays True, so this leaves bSuccC
                                            ' unchanged. Once any item fails, the result stays
                                            ' False.
                                            bSuccC = bSuccC And bSuccess
                                        Else
                                            bSuccC = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        End If
                                    End If
                                Else
                                    ' A procedure error marks the batch as failed, but the loop
                                    ' goes on with the next item.
                                    bSuccC = False
                                    _log.Info("Registration device Falied")
                                    If DS.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, ServiceConfigurationDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDevice",
                                                                           DS.Tables(0).Rows(0)("ErrorNumber"),
                                                                           DS.Tables(0).Rows(0)("ErrorSeverity"),
                                                                           DS.Tables(0).Rows(0)("ErrorState"),
                                                                           DS.Tables(0).Rows(0)("ErrorProcedure"),
                                                                           DS.Tables(0).Rows(0)("ErrorLine"),
                                                                           DS.Tables(0).Rows(0)("ErrorMessage")))
                                    End If
                                End If
                            Else
                                ' An empty first table counts as a failure for this item, just
                                ' like a missing data set or zero tables.
                                bSuccC = False
                                _log.Error(String.Format("An error ocurred on method {0}, ServiceConfigurationDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", MethodBase.GetCurrentMethod().Name))
                            End If
                        Else
                            bSuccC = False
                            _log.Error(String.Format("An error ocurred on method {0}, ServiceConfigurationDAL. DS.Tables = 0, expecting > 0 ", MethodBase.GetCurrentMethod().Name))
                        End If
                    Else
                        bSuccC = False
                        _log.Error(String.Format("An error ocurred on method {0}, ServiceConfigurationDAL. DS variable is nothing", MethodBase.GetCurrentMethod().Name))
                    End If
                    ' The parameters are cleared before the next item, which builds a new command
                    ' with its own parameters.
                    cmd.Parameters.Clear()
                Next
                ' Example: with three items where the second returns @RowCount = 0, the method
                ' returns False even though the first and third succeeded.
                Return bSuccC
            Catch ex As Exception
                _log.Error(String.Format("An error Ocurred. {0} - {1}", [MethodBase].GetCurrentMethod().ReflectedType.FullName, [MethodBase].GetCurrentMethod().Name), ex)
                ' An exception stops the loop, so later items are never sent, while earlier items
                ' have already been executed. False is returned, and the exception is not
                ' rethrown.
                Return False
            Finally
                ' Only the command and data set of the last item are still referenced here.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

#End Region

    End Class

End Namespace
