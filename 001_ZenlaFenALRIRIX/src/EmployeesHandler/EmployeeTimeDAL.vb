' Data access for employee shift time records, done entirely through stored procedures in the prk
' schema. It relies on the GenericDALv2 base helpers GetDataSetFromCommand, GetListFromCommand and
' GetItemFromCommand. Each method builds a SqlCommand, adds parameters, logs Begin and End, and
' disposes the command in Finally. Before each call except the by-employee lookup, a method
' rereads the PropertyID config value into the shared _PropertyID field and sends it only when it
' is above 1. The read methods log errors and return Nothing. The two write methods check the
' ErrorNumber row and the @RowCount output, and rethrow any exception.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace EmployeesHandler
    ''' <summary>
    ''' Typed to EmployeeTime, so the list and item helpers of the base class map result rows into
    ''' EmployeeTime objects.
    ''' </summary>
    Public Class EmployeeTimeDAL
        Inherits GenericDALv2(Of EmployeeTime)

        ''' <summary>
        ''' ShiftID defaults to -1, which means no filter. When exactly one shift comes back and the
        ''' procedure also returns a second table, that table is attached to the shift as its logs.
        ''' </summary>
        Public Function RetrieveEmployeeTime(Optional ByVal ShiftID As Integer = -1) As List(Of EmployeeTime)
            _log.Info(String.Format("Begin : {0}", MethodBase.GetCurrentMethod().Name))
            Dim result As List(Of EmployeeTime)
            Dim cmdGetData As SqlCommand

            Try
                cmdGetData = New SqlCommand("prk.RetrieveEmployee_Time")
                cmdGetData.CommandType = CommandType.StoredProcedure

                ' Check if values were provided.
                cmdGetData.Parameters.Clear()
                ' -1 is the sentinel for "all shifts", so the @ShiftID parameter is sent only for
                ' a real ID. A shift whose ID is -1 therefore cannot be requested on its own.
                If ShiftID <> -1 Then cmdGetData.Parameters.Add(New SqlParameter("@ShiftID", SqlDbType.Int)).Value = ShiftID

                ' The config value is read as a string that defaults to "1", and VB converts it
                ' for the comparison below. For example, a config value of "3" sends @PropertyID =
                ' 3, while a missing value or "1" leaves the parameter off.
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmdGetData.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' The whole DataSet is fetched rather than a mapped list, because the second table
                ' holds the log rows that ConvertToList does not handle.
                Dim ds As DataSet = GetDataSetFromCommand(cmdGetData)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' Only the first table is mapped into EmployeeTime objects.
                        result = ConnectionHelper.ConvertToList(Of EmployeeTime)(ds.Tables(0))
                    End If

                    'Check if ds contains second table (Employee logs)
                    If ds.Tables.Count > 1 And result.Count = 1 Then
                        ' A copy is stored because the table would otherwise still belong to ds.
                        ' This only happens for a single-shift result, as when a specific ShiftID
                        ' is requested.
                        result(0).EmployeeTimeLogs = ds.Tables(1).Copy
                    End If
                End If
            Catch ex As Exception
                ' The exception is swallowed and the method returns Nothing, so callers must tell
                ' Nothing (failure) apart from an empty list (no rows).
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.EmployeeTimeDAL", "RetrieveEmployeeTime"), ex)
                result = Nothing
            Finally
                ' This runs on both success and failure, so the command never outlives the call.
                If cmdGetData IsNot Nothing Then cmdGetData.Dispose()
                cmdGetData = Nothing
            End Try
            _log.Info(String.Format("End : {0}", MethodBase.GetCurrentMethod().Name))
            Return result

        End Function

        ''' <summary>
        ''' The three filter strings are passed straight to the procedure as NVarChar values. Which
        ''' column they select and how the view narrows the rows is decided in SQL, not here.
        ''' </summary>
        Public Function RetrieveEmployeeTimeByFilter(ByVal FilterField As String, ByVal FilterValue As String, ByVal CurrentView As String) As List(Of EmployeeTime)
            _log.Info(String.Format("Begin : {0}", MethodBase.GetCurrentMethod().Name))
            Dim result As List(Of EmployeeTime)
            Dim cmdGetData As SqlCommand

            Try
                cmdGetData = New SqlCommand("prk.RetrieveEmployee_TimeByFilter")
                cmdGetData.CommandType = CommandType.StoredProcedure

                cmdGetData.Parameters.Clear()

                cmdGetData.Parameters.Add(New SqlParameter("@FilterField", SqlDbType.NVarChar)).Value = FilterField
                cmdGetData.Parameters.Add(New SqlParameter("@FilterValue", SqlDbType.NVarChar)).Value = FilterValue
                cmdGetData.Parameters.Add(New SqlParameter("@CurrentView", SqlDbType.NVarChar)).Value = CurrentView

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmdGetData.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' GetListFromCommand runs the command and maps its rows to EmployeeTime in one
                ' step.
                result = GetListFromCommand(cmdGetData)
            Catch ex As Exception
                ' As with the other reads, failures are logged and turned into a Nothing result
                ' rather than thrown.
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.", "RetrieveEmployeeTimeByFilter"), ex)
                result = Nothing
            Finally
                If cmdGetData IsNot Nothing Then cmdGetData.Dispose()
                cmdGetData = Nothing
            End Try
            _log.Info(String.Format("End : {0}", MethodBase.GetCurrentMethod().Name))
            Return result
        End Function

        ''' <summary>
        ''' Returns one EmployeeTime for the employee, or Nothing on error. No PropertyID is sent
        ''' here.
        ''' </summary>
        Public Function RetrieveEmployeeTimeByEmployeeID(ByVal EmployeeID As Integer, Optional ByVal ConnectionString As String = "") As EmployeeTime
            _log.Info(String.Format("Begin : {0}", MethodBase.GetCurrentMethod().Name))
            Dim result As EmployeeTime
            Dim cmdGetData As SqlCommand

            Try
                cmdGetData = New SqlCommand("prk.RetrieveEmployee_TimeByEmployeeID")
                cmdGetData.CommandType = CommandType.StoredProcedure

                cmdGetData.Parameters.Clear()

                cmdGetData.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID

                ' A non-empty ConnectionString gives the command its own SqlConnection to a chosen
                ' database. An empty one leaves Connection unset for GetItemFromCommand to work
                ' with.
                If Not String.IsNullOrEmpty(ConnectionString) Then cmdGetData.Connection = New SqlConnection(ConnectionString)

                ' GetItemFromCommand produces a single mapped EmployeeTime rather than a list.
                result = GetItemFromCommand(cmdGetData)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.EmployeeTimeDAL", "RetrieveEmployeeTimeByEmployeeID"), ex)
                result = Nothing
            Finally
                If cmdGetData IsNot Nothing Then cmdGetData.Dispose()
                cmdGetData = Nothing
            End Try
            _log.Info(String.Format("End : {0}", MethodBase.GetCurrentMethod().Name))
            Return result
        End Function

        Public Function AddUpdateOrDeleteEmployeeTime(ByVal EmployeeTime As EmployeeTime, ByVal aui As AuthenticatedUserInformation, ByVal Action As Integer, Optional ByVal ConnectionString As String = "") As Boolean
            _log.Info(String.Format("Begin : {0}", MethodBase.GetCurrentMethod().Name))
            Dim result As Boolean
            Dim ErrorNumber As Integer
            Dim cmdGetData As SqlCommand
            Dim dsResponse As DataSet

            Try
                cmdGetData = New SqlCommand("prk.AddUpdateOrDeleteEmployee_Time")
                cmdGetData.CommandType = CommandType.StoredProcedure

                ' Same rule as the lookup: an explicit connection string routes this write to that
                ' database.
                If Not String.IsNullOrEmpty(ConnectionString) Then cmdGetData.Connection = New SqlConnection(ConnectionString)

                'Cmd parameters
                cmdGetData.Parameters.Add(New SqlParameter("@ShiftID", SqlDbType.Int)).Value = EmployeeTime.ShiftID

                ' Every column parameter below is skipped for Action 3, because that operation
                ' needs only the shift key.
                If Not Action = 3 Then
                    ' Optional fields are left off when they are empty. This lets the procedure
                    ' tell "not supplied" apart from a real value.
                    If Not String.IsNullOrEmpty(EmployeeTime.ShiftNumber) Then
                        cmdGetData.Parameters.Add(New SqlParameter("@ShiftNumber", SqlDbType.Int)).Value = EmployeeTime.ShiftNumber
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.EmployeeID) Then
                        cmdGetData.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeTime.EmployeeID
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.LocationID) Then
                        cmdGetData.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = EmployeeTime.LocationID
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.StartDateTime) Then
                        ' "01010001" is DateTime.MinValue formatted as MMddyyyy, the value of an
                        ' unset DateTime. It also falls below the SmallDateTime range, which
                        ' starts in 1900. For example, a StartDateTime never assigned formats to
                        ' "01010001" and is not sent.
                        If Not EmployeeTime.StartDateTime.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@StartDateTime", SqlDbType.SmallDateTime)).Value = EmployeeTime.StartDateTime
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.EndDateTime) Then
                        ' The same unset-date check is applied to the end time and to each of the
                        ' three break start and end pairs below.
                        If Not EmployeeTime.EndDateTime.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@EndDateTime", SqlDbType.SmallDateTime)).Value = EmployeeTime.EndDateTime
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.StartBreak1) Then
                        If Not EmployeeTime.StartBreak1.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@StartBreak1", SqlDbType.SmallDateTime)).Value = EmployeeTime.StartBreak1
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.EndBreak1) Then
                        If Not EmployeeTime.EndBreak1.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@EndBreak1", SqlDbType.SmallDateTime)).Value = EmployeeTime.EndBreak1
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.StartBreak2) Then
                        If Not EmployeeTime.StartBreak2.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@StartBreak2", SqlDbType.SmallDateTime)).Value = EmployeeTime.StartBreak2
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.EndBreak2) Then
                        If Not EmployeeTime.EndBreak2.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@EndBreak2", SqlDbType.SmallDateTime)).Value = EmployeeTime.EndBreak2
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.StartBreak3) Then
                        If Not EmployeeTime.StartBreak3.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@StartBreak3", SqlDbType.SmallDateTime)).Value = EmployeeTime.StartBreak3
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.EndBreak3) Then
                        If Not EmployeeTime.EndBreak3.ToString("MMddyyyy") = "01010001" Then cmdGetData.Parameters.Add(New SqlParameter("@EndBreak3", SqlDbType.SmallDateTime)).Value = EmployeeTime.EndBreak3
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.TotalWorkHours) Then
                        ' Hours and tips go as Float, and only when non-empty.
                        cmdGetData.Parameters.Add(New SqlParameter("@TotalWorkHours", SqlDbType.Float)).Value = EmployeeTime.TotalWorkHours
                    End If

                    If Not String.IsNullOrEmpty(EmployeeTime.Tips) Then
                        cmdGetData.Parameters.Add(New SqlParameter("@Tips", SqlDbType.Float)).Value = EmployeeTime.Tips
                    End If

                    ' TotalParks, TotalPulls and AreaID are always sent for non-delete actions,
                    ' even when they are zero.
                    cmdGetData.Parameters.Add(New SqlParameter("@TotalParks", SqlDbType.Int)).Value = EmployeeTime.TotalParks
                    cmdGetData.Parameters.Add(New SqlParameter("@TotalPulls", SqlDbType.Int)).Value = EmployeeTime.TotalPulls
                    cmdGetData.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = EmployeeTime.AreaID

                    ' The username is added only when an authenticated user is given and has a
                    ' name. Otherwise the procedure receives no @Username.
                    If Not aui Is Nothing Then
                        If Not String.IsNullOrEmpty(aui.Username) Then
                            cmdGetData.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = aui.Username
                        End If
                    End If

                    ' PropertyID is reread from config on each write, with the same rule: it is
                    ' sent only when above 1.
                    _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                    If _PropertyID > 1 Then cmdGetData.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                ' @Action and both output parameters are added for every action, including 3.
                cmdGetData.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are filled by the procedure and read from the command
                ' after GetDataSetFromCommand returns.
                cmdGetData.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmdGetData.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                'Halt all processes here and push the cart to SQL.
                dsResponse = GetDataSetFromCommand(cmdGetData)

                ' The procedure reports its outcome as a row in the first result table, with
                ' ErrorNumber, ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and
                ' ErrorMessage columns.
                If Not dsResponse Is Nothing Then
                    If dsResponse.Tables.Count > 0 Then
                        If dsResponse.Tables(0).Rows.Count > 0 Then
                            ' ErrorNumber 0 means SQL raised no error, but success still depends
                            ' on @RowCount.
                            ErrorNumber = dsResponse.Tables(0).Rows(0)("ErrorNumber")

                            If ErrorNumber = 0 Then
                                If cmdGetData.Parameters.Contains("@RowCount") Then
                                    ' At least one affected row is required for True. A clean run
                                    ' that touched nothing is treated as failure.
                                    If CInt(cmdGetData.Parameters("@RowCount").Value) > 0 Then
                                        result = True

                                        If Action = 1 Then
                                            If cmdGetData.Parameters.Contains("@Identity") Then
                                                ' On Action 1 the generated key is written into the
                                                ' caller's EmployeeTime, so the passed object gains
                                                ' its new ShiftID as a side effect.
                                                EmployeeTime.ShiftID = cmdGetData.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        result = False
                                        ' For example, updating a ShiftID that does not exist
                                        ' gives ErrorNumber 0 and @RowCount 0, so the result is
                                        ' False with this warning.
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                result = False
                                ' A non-zero ErrorNumber makes the result False, and every error
                                ' column from the response row is written to the log.
                                _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteEmployeeTime", dsResponse.Tables(0).Rows(0)("ErrorNumber"), dsResponse.Tables(0).Rows(0)("ErrorSeverity"), dsResponse.Tables(0).Rows(0)("ErrorState"), dsResponse.Tables(0).Rows(0)("ErrorProcedure"), dsResponse.Tables(0).Rows(0)("ErrorLine"), dsResponse.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' An empty response table means the outcome cannot be judged, so the
                            ' result is False.
                            result = False
                            _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteEmployeeTime"))
                        End If
                    Else
                        ' The same applies when the DataSet has no tables at all.
                        result = False
                        _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteEmployeeTime"))
                    End If
                Else
                    ' A Nothing DataSet is also treated as failure.
                    result = False
                    _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. DS variable is nothing", "AddUpdateOrDeleteEmployeeTime"))
                    ' Ends the submission of data to SQL
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL.", "AddUpdateOrDeleteEmployeeTime"), ex)
                result = False
                ' Unlike the reads, writes rethrow after logging, so the caller sees the exception
                ' rather than a False result.
                Throw
            Finally
                If cmdGetData IsNot Nothing Then cmdGetData.Dispose()
                cmdGetData = Nothing
                ' The response DataSet is disposed here because only its first row was needed, and
                ' that row was read above.
                If dsResponse IsNot Nothing Then
                    dsResponse.Dispose()
                    dsResponse = Nothing
                End If
            End Try
            _log.Info(String.Format("End : {0}", MethodBase.GetCurrentMethod().Name))
            Return result
        End Function

        ''' <summary>
        ''' Inserts one audit entry describing a change to a shift field. It uses the same response
        ''' checks as AddUpdateOrDeleteEmployeeTime, but has no Action and no identity output.
        ''' </summary>
        Public Function AddEmployeeTimeLog(ByVal EmployeeTimeLog As EmployeeTimeLog, ByVal aui As AuthenticatedUserInformation) As Boolean
            _log.Info(String.Format("Begin : {0}", MethodBase.GetCurrentMethod().Name))
            Dim result As Boolean
            Dim ErrorNumber As Integer
            Dim cmdGetData As SqlCommand
            Dim dsResponse As DataSet

            Try
                cmdGetData = New SqlCommand("prk.AddEmployee_Time_Log")
                cmdGetData.CommandType = CommandType.StoredProcedure

                'Cmd parameters
                cmdGetData.Parameters.Add(New SqlParameter("@ShiftID", SqlDbType.Int)).Value = EmployeeTimeLog.ShiftID
                ' The FieldChange property is sent as @FieldChanged. The value parameters are
                ' capped at 50 characters and Reason at 500.
                cmdGetData.Parameters.Add(New SqlParameter("@FieldChanged", SqlDbType.NVarChar, 50)).Value = EmployeeTimeLog.FieldChange
                ' An unset date rendered as text contains "1/1/0001", for example "1/1/0001
                ' 12:00:00 AM", and is logged as an empty previous value instead. PreviousValue
                ' must not be Nothing, or Contains throws and the exception is rethrown.
                If Not EmployeeTimeLog.PreviousValue.Contains("1/1/0001") Then
                    cmdGetData.Parameters.Add(New SqlParameter("@PreviousValue", SqlDbType.NVarChar, 50)).Value = EmployeeTimeLog.PreviousValue
                Else
                    cmdGetData.Parameters.Add(New SqlParameter("@PreviousValue", SqlDbType.NVarChar, 50)).Value = String.Empty
                End If
                ' NewValue gets no such check, so an unset date in it is stored as text.
                cmdGetData.Parameters.Add(New SqlParameter("@NewValue", SqlDbType.NVarChar, 50)).Value = EmployeeTimeLog.NewValue
                cmdGetData.Parameters.Add(New SqlParameter("@Reason", SqlDbType.NVarChar, 500)).Value = EmployeeTimeLog.Reason

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmdGetData.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                If Not aui Is Nothing Then
                    If Not String.IsNullOrEmpty(aui.Username) Then
                        cmdGetData.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = aui.Username
                    End If
                End If

                ' Only @RowCount is returned, because a log insert needs no generated key from the
                ' caller's side.
                cmdGetData.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                'Halt all processes here and push the cart to SQL.
                dsResponse = GetDataSetFromCommand(cmdGetData)

                If Not dsResponse Is Nothing Then
                    If dsResponse.Tables.Count > 0 Then
                        If dsResponse.Tables(0).Rows.Count > 0 Then
                            ' The ErrorNumber row is interpreted exactly as in
                            ' AddUpdateOrDeleteEmployeeTime.
                            ErrorNumber = dsResponse.Tables(0).Rows(0)("ErrorNumber")

                            If ErrorNumber = 0 Then
                                If cmdGetData.Parameters.Contains("@RowCount") Then
                                    ' True requires at least one inserted row.
                                    If CInt(cmdGetData.Parameters("@RowCount").Value) > 0 Then
                                        result = True
                                    Else
                                        result = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                result = False
                                ' Non-zero ErrorNumber: every error column from the procedure is
                                ' logged and the result is False.
                                _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddEmployeeTimeLog", dsResponse.Tables(0).Rows(0)("ErrorNumber"), dsResponse.Tables(0).Rows(0)("ErrorSeverity"), dsResponse.Tables(0).Rows(0)("ErrorState"), dsResponse.Tables(0).Rows(0)("ErrorProcedure"), dsResponse.Tables(0).Rows(0)("ErrorLine"), dsResponse.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            result = False
                            _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddEmployeeTimeLog"))
                        End If
                    Else
                        result = False
                        _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. DS.Tables = 0, expecting > 0 ", "AddEmployeeTimeLog"))
                    End If
                Else
                    result = False
                    _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL. DS variable is nothing", "AddEmployeeTimeLog"))
                    ' Ends the submission of data to SQL
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeTimeDAL.", "AddEmployeeTimeLog"), ex)
                result = False
                ' Exceptions propagate after logging, matching the other write method.
                Throw
            Finally
                If cmdGetData IsNot Nothing Then cmdGetData.Dispose()
                cmdGetData = Nothing
                If dsResponse IsNot Nothing Then
                    dsResponse.Dispose()
                    dsResponse = Nothing
                End If
            End Try
            _log.Info(String.Format("End : {0}", MethodBase.GetCurrentMethod().Name))
            Return result
        End Function

        ''' <summary>
        ''' Returns the raw first result table rather than mapped objects, because the row shape
        ''' belongs to the procedure and not to EmployeeTime.
        ''' </summary>
        Public Function RetrieveEmployeesClockedInByLocation() As DataTable
            _log.Info(String.Format("Begin : {0}", MethodBase.GetCurrentMethod().Name))
            Dim result As DataTable
            Dim cmdGetData As SqlCommand

            Try
                cmdGetData = New SqlCommand("prk.RetrieveEmployees_ClockedInByLocation")
                cmdGetData.CommandType = CommandType.StoredProcedure

                'Cmd parameters
                cmdGetData.Parameters.Clear()

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmdGetData.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' If the DataSet is Nothing or has no tables, this line throws. The Catch below
                ' then turns that into a Nothing result.
                result = GetDataSetFromCommand(cmdGetData).Tables(0)
            Catch ex As Exception
                ' Errors are logged and the method returns Nothing, so callers must check the
                ' returned table before reading it.
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.", "RetrieveEmployeesClockedInByLocation"), ex)
                result = Nothing
            Finally
                If cmdGetData IsNot Nothing Then cmdGetData.Dispose()
                cmdGetData = Nothing
            End Try
            _log.Info(String.Format("End : {0}", MethodBase.GetCurrentMethod().Name))
            Return result
        End Function

    End Class

End Namespace
