' Records employee crossings into and out of a garage, pages through the recorded crossings with
' optional filters, and checks whether an employee is currently inside. Each method builds a
' stored-procedure SqlCommand, hands it to an execution helper inherited from GenericDALv2, reads
' the returned rows or output parameters, and disposes the command in its Finally block. Failures
' are logged through the inherited _log and then rethrown. The insert and the search both reload
' the PropertyID config value into the shared _PropertyID field before they run, so each call
' picks up the current setting.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports CommonUtilities.DBHelper
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
Public Class GarageEntryExitDAL
    Inherits GenericDALv2(Of GarageEntryExit)
    Public Function AddGarageEntryExit(ByVal GEE As GarageEntryExit, Optional ByVal ConnectionString As String = "") As Boolean
        Dim success As Boolean
        Dim cmd As SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            cmd = New SqlCommand("val.AddGarageEntryExit")
            cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", SqlDbType.Int)).Value = GEE.EmployeeID
            ' The parameter is a fixed three-character Char, so SQL Server pads a shorter
            ' Direction value to three characters.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@Direction", SqlDbType.Char, 3)).Value = GEE.Direction
            cmd.Parameters.Add(New SqlClient.SqlParameter("@AreaID", SqlDbType.Int)).Value = CheckSqlInt(GEE.AreaID)
            cmd.Parameters.Add(New SqlClient.SqlParameter("@DeviceID", SqlDbType.Int)).Value = CheckSqlInt(GEE.DeviceID)
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = CheckSqlBigInt(GEE.ParkingTransID)
            ' This output is read back only after GetDataSetFromCommand has run the procedure.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.CommandType = CommandType.StoredProcedure
            If Not String.IsNullOrEmpty(ConnectionString) Then
                cmd.Connection = New SqlConnection(ConnectionString)
            End If
            ' @PropertyID is sent only when the configured value exceeds 1. A setting of "2" adds
            ' the parameter, while the default "1" leaves it off the call.
            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ds = GetDataSetFromCommand(cmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The procedure reports its status in the first row. An ErrorNumber of 0
                        ' means success, and any other value carries the SQL error details logged
                        ' in the Else branch.
                        Dim errorN As Integer = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                        If errorN = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                ' Zero affected rows counts as a failure even though no error was
                                ' reported, but it is logged only as a warning.
                                If CType(cmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                    success = True
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            success = False
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddGarageEntryExit",
                                                     CStr(ds.Tables(0).Rows(0)("ErrorNumber")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorState")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorProcedure")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                        End If
                    Else
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, GarageEntryExitDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                 "AddGarageEntryExit"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, GarageEntryExitDAL. DS.Tables = 0, expecting > 0 ",
                                             "AddGarageEntryExit"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, GarageEntryExitDAL. DS variable is nothing",
                                         "AddGarageEntryExit"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, GarageEntryExitDAL.",
                                     "AddGarageEntryExit"), ex)
            success = False
            ' Rethrowing means the caller sees the original exception rather than a False result.
            Throw
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, and the actual results come back through the
    ''' ByRef dt and RecordCount arguments. Filters that are empty strings are omitted so the
    ''' procedure does not filter on them. Dates are passed through as text, unparsed.
    ''' </summary>
    Public Function RetrieveGarageEntryExit(ByVal EmployeeName As String, ByVal EmployeeNumber As String, ByVal InOut As String, ByVal BeginDate As String, ByVal EndDate As String, ByVal PageNumber As Integer, ByVal PageSize As Integer, ByVal SortFields As String, ByVal SortOrder As String, ByRef RecordCount As Integer, ByRef dt As DataTable) As Boolean
        Dim ds As DataSet = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = New SqlCommand("val.[RetrieveGarageEntryExit]")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            ' Any table the caller passed in is released first, so dt comes back as Nothing when
            ' the query returns no rows, never holding stale data from an earlier page.
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If

            If Not String.IsNullOrEmpty(EmployeeName) Then
                cmd.Parameters.Add("@EmployeeName", SqlDbType.NVarChar).Value = EmployeeName
            End If
            If Not String.IsNullOrEmpty(EmployeeNumber) Then
                cmd.Parameters.Add("@EmployeeNumber", SqlDbType.NVarChar).Value = EmployeeNumber
            End If
            If Not String.IsNullOrEmpty(InOut) Then
                cmd.Parameters.Add("@InOut", SqlDbType.NVarChar).Value = InOut
            End If
            If Not String.IsNullOrEmpty(BeginDate) Then
                cmd.Parameters.Add("@BeginDate", SqlDbType.NVarChar).Value = BeginDate
            End If
            If Not String.IsNullOrEmpty(EndDate) Then
                cmd.Parameters.Add("@EndDate", SqlDbType.NVarChar).Value = EndDate
            End If

            cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
            ' A PageSize of -1 means the page size is not sent at all.
            If PageSize <> -1 Then
                cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
            End If

            ' The total count is requested only for page 1, so callers paging forward should keep
            ' the count they received with the first page.
            If PageNumber = 1 Then
                cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
            Else
                cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
            End If

            If Not String.IsNullOrEmpty(SortFields) Then
                cmd.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
            End If
            If Not String.IsNullOrEmpty(SortFields) Then
                cmd.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
            End If
            cmd.Parameters.Add(New SqlClient.SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ds = GetDataSetFromCommand(cmd)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The table is copied so it stays usable after the DataSet is disposed in
                        ' Finally.
                        dt = ds.Tables(0).Copy()
                    End If
                End If
            End If
            If cmd.Parameters.Contains("@pRecordCount") Then
                ' When the procedure leaves the output as DBNull, as can happen on pages after the
                ' first, RecordCount keeps whatever value the caller passed in.
                If Not IsDBNull(cmd.Parameters("@pRecordCount").Value) Then
                    RecordCount = CType(cmd.Parameters("@pRecordCount").Value, Integer)
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveGarageEntryExit"), ex)
            Throw
        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            GC.Collect()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The single value returned by GetValueFromCommand is converted to Boolean and returned.
    ''' Exceptions are logged and rethrown rather than reported as False.
    ''' </summary>
    Public Function IsEmployeeInGarage(ByVal EmployeeID As Integer) As Boolean
        Dim IsEmplInGarage As Boolean = False
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = New SqlCommand("val.IsEmployeeInGarage")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", EmployeeID))

            IsEmplInGarage = GetValueFromCommand(cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsEmployeeInGarage"), ex)
            Throw
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try
        Return IsEmplInGarage
    End Function
End Class
End Namespace
