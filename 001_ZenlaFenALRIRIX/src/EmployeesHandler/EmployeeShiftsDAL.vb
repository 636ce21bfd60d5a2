' Wraps two stored procedures that read and write employee shift definitions, each call building a
' fresh SqlCommand for the inherited GenericDALv2 helpers and disposing it afterwards.
' RetrieveEmployeeShifts filters by shift number only when one is given, and returns Nothing after
' logging any exception. AddUpdateOrDeleteEmployeeShift sends the shift with an Action code and
' judges success from an ErrorNumber row and the @RowCount output parameter, writing @Identity
' back to ShiftNumber on insert. PropertyID is read from configuration on each call and kept in
' the inherited _PropertyID field.
Imports System.Data
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace EmployeesHandler
    Public Class EmployeeShiftsDAL
        Inherits GenericDALv2(Of EmployeeShift)

#Region "Methods"
        ''' <summary>
        ''' ShiftNumber -1 means no filter, so all shifts visible for the property come back; a
        ''' non-empty ConnectionString puts the command on its own new connection.
        ''' </summary>
        Public Function RetrieveEmployeeShifts(Optional ByVal ShiftNumber As Integer = -1, Optional ConnectionString As String = "") As List(Of EmployeeShift)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployee_Shifts")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                If ShiftNumber <> -1 Then
                    Dim oParam As SqlParameter = New SqlParameter("@ShiftNumber", SqlDbType.Int)
                    oParam.Value = ShiftNumber
                    cmd.Parameters.Add(oParam)
                End If
                ' Configuration is read on every call with "1" as the default; only a PropertyID
                ' above 1 adds @PropertyID, and a non-numeric value throws into the Catch below.
                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                If _PropertyID > 1 Then
                    Dim oParam As SqlParameter = New SqlParameter("@PropertyID", SqlDbType.Int)
                    oParam.Value = _PropertyID
                    cmd.Parameters.Add(oParam)
                End If
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If
                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveEmployeeShifts)}, EmployeeHandler.EmployeesDAL", ex)
                ' Failures return Nothing, not an empty list, so callers must test for Nothing.
                Return Nothing
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteEmployeeShift(ByVal EmployeeShift As EmployeeShift, ByVal aui As AuthenticatedUserInformation, ByVal Action As Integer) As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try

                cmd = New SqlCommand("prk.AddUpdateOrDeleteEmployee_Shifts")
                cmd.CommandType = CommandType.StoredProcedure
                Dim oParam As SqlParameter = New SqlParameter("@ShiftNumber", SqlDbType.Int)
                oParam.Value = EmployeeShift.ShiftNumber
                cmd.Parameters.Add(oParam)
                If Action <> 3 Then
                    ' StartTime, EndTime and Description go as NVarChar text; empty or Nothing
                    ' values are left off rather than sent as empty strings.
                    If Not String.IsNullOrEmpty(EmployeeShift.StartTime) Then
                        oParam = New SqlParameter("@StartTime", SqlDbType.NVarChar)
                        oParam.Value = EmployeeShift.StartTime
                        cmd.Parameters.Add(oParam)
                    End If
                    If Not String.IsNullOrEmpty(EmployeeShift.EndTime) Then
                        oParam = New SqlParameter("@EndTime", SqlDbType.NVarChar)
                        oParam.Value = EmployeeShift.EndTime
                        cmd.Parameters.Add(oParam)
                    End If
                    If Not String.IsNullOrEmpty(EmployeeShift.Description) Then
                        oParam = New SqlParameter("@Description", SqlDbType.NVarChar)
                        oParam.Value = EmployeeShift.Description
                        cmd.Parameters.Add(oParam)
                    End If
                    If Not String.IsNullOrEmpty(aui.Username) Then
                        oParam = New SqlParameter("@Username", SqlDbType.NVarChar)
                        oParam.Value = aui.Username
                        cmd.Parameters.Add(oParam)
                    End If
                    ' The same PropertyID rule as in RetrieveEmployeeShifts applies, and only for
                    ' Actions other than 3.
                    _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                    If _PropertyID > 1 Then
                        oParam = New SqlParameter("@PropertyID", SqlDbType.Int)
                        oParam.Value = _PropertyID
                        cmd.Parameters.Add(oParam)
                    End If
                End If
                oParam = New SqlParameter("@Action", SqlDbType.Int)
                oParam.Value = Action
                cmd.Parameters.Add(oParam)
                ' The procedure fills @RowCount and @Identity, which are read only after
                ' GetDataSetFromCommand has returned.
                oParam = New SqlParameter("@RowCount", SqlDbType.Int)
                oParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(oParam)
                oParam = New SqlParameter("@Identity", SqlDbType.Int)
                oParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(oParam)

                ds = GetDataSetFromCommand(cmd)

                ' Success needs a dataset whose first table has a first row with ErrorNumber 0; a
                ' missing dataset, table or row, or a non-zero ErrorNumber, is logged and returns
                ' False.
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim errNum As Integer = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                            If errNum = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Example: Action 1 with @RowCount 1 and @Identity 4 sets
                                    ' ShiftNumber to 4 and returns True, while @RowCount 0 with no
                                    ' error only warns and returns False.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        'Retrieve the ShiftNumber if Action = 1 (Insert)
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                EmployeeShift.ShiftNumber = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                        Return True
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                ' The error columns ErrorSeverity, ErrorState, ErrorProcedure,
                                ' ErrorLine and ErrorMessage must also be present in that row, or
                                ' building this message throws.
                                _log.Error(
                                    $"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeShift)}, EmployeeShiftsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0).Item("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0).Item("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0).Item("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))} ")
                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeShift)}, EmployeeShiftsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeShift)}, EmployeeShiftsDAL. DS.Tables = 0, expecting > 0 ")
                        Return False
                    End If
                Else
                    'the ds is nothing
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeShift)}, EmployeeShiftsDAL. DS variable is nothing")
                    Return False
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeShift)}, EmployeeShiftsDAL.", ex)
                ' Exceptions are rethrown after logging, so callers see failures here, unlike the
                ' retrieve method.
                Throw
            Finally
                ' Disposal runs on every exit path, including the early Returns and the rethrow.
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
                If Not ds Is Nothing Then ds.Dispose()
                ds = Nothing
            End Try
        End Function

#End Region

    End Class
End Namespace
