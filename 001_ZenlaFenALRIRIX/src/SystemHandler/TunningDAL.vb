' Runs database maintenance and data-movement stored procedures, plus one free-text command, and
' reports each outcome as a Boolean. Every public method follows the same path: it builds a
' SqlCommand, attaches the caller's connection when one is given, sets a long timeout, hands the
' command to GetDataSetFromCommand, and then disposes the command and the returned DataSet in
' Finally, so callers learn only whether the call threw. Errors are logged through _log with the
' class and method name and become False rather than being rethrown. ExecuteDatabaseBackup falls
' back to RetrieveLastBackupFileName when the backup procedure returns no file name.
' ExecuteImportEmployees reshapes its input through CreateImportTypeTable before sending it as a
' table-valued parameter.
Imports System.Reflection
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace SystemHandler
Public Class TunningDAL
    Inherits GenericDALv2(Of ServiceConfiguration)
    ''' <summary>
    ''' Runs syst.[Tuning] with no parameters. True means only that GetDataSetFromCommand returned
    ''' without an exception; the result set is disposed unread.
    ''' </summary>
    Public Function ExecuteTuning(Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean
        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try

            ocmd = New SqlClient.SqlCommand("syst.[Tuning]")
            ' When conn is Nothing, the command reaches GetDataSetFromCommand with no connection
            ' set on it.
            If conn IsNot Nothing Then ocmd.Connection = conn
            ocmd.CommandType = CommandType.StoredProcedure
            ' CommandTimeout is in seconds, so 10000 allows about 2 hours 47 minutes (10000 / 3600
            ' ≈ 2.78) instead of the 30-second default.
            ocmd.CommandTimeout = 10000         'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            Return True

        Catch ex As Exception
            ' The log entry carries the declaring type's full name and this method's name, both
            ' found by reflection, so the same line works unchanged in every method of the class.
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            Return False
        Finally
            ' Finally runs even after the Return in Try or Catch, so the command and the DataSet
            ' are disposed on both the success and failure paths.
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs syst.[ArchiveParking] with Condition passed as an NVarChar parameter value, not spliced
    ''' into the SQL text.
    ''' </summary>
    Public Function ExecuteArchive(ByVal Condition As String, Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean
        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try

            ocmd = New SqlClient.SqlCommand("syst.[ArchiveParking]")
            If conn IsNot Nothing Then ocmd.Connection = conn
            ocmd.CommandType = CommandType.StoredProcedure
            ' No size is given for @Condition, so ADO.NET sizes the parameter from the length of
            ' the string.
            ocmd.Parameters.Add(New SqlClient.SqlParameter("@Condition", SqlDbType.NVarChar)).Value = Condition

            ocmd.CommandTimeout = 10000         'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            Return True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            Return False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Backs up the database to Path and reports the produced file name through the ByRef
    ''' CurrentFileName. The End log entry sits after the Try block, so Begin and End entries
    ''' bracket the call even when it fails.
    ''' </summary>
    Public Function ExecuteDatabaseBackup(ByVal Path As String, _
                                          Optional ByVal conn As SqlClient.SqlConnection = Nothing, _
                                          Optional ByVal JustLog As Boolean = False, _
                                          Optional ByRef CurrentFileName As String = "") As Boolean

        _log.Info(String.Format("Begin {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try

            ocmd = New SqlClient.SqlCommand("syst.[DatabaseBackup_v1]")
            If conn IsNot Nothing Then ocmd.Connection = conn
            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.Parameters.Add(New SqlClient.SqlParameter("@Directory", SqlDbType.NVarChar)).Value = Path

            ' Int32.MaxValue seconds lets the backup run for practically as long as it takes,
            ' unlike the 10000-second limit used by the other methods.
            ocmd.CommandTimeout = Int32.MaxValue         'Default Time 30
            ' @JustLog is sent only when it is True; when it is False the parameter is omitted and
            ' the procedure's own default applies.
            If JustLog Then ocmd.Parameters.Add(New SqlClient.SqlParameter("@JustLog", SqlDbType.Bit)).Value = JustLog
            ' The output parameter is sized to 1000 characters, and its value is read back only
            ' after the command has run.
            Dim p = ocmd.Parameters.Add(New SqlClient.SqlParameter("@CurrentFileName", SqlDbType.NVarChar, 1000))
            p.Direction = ParameterDirection.Output

            dsAux = GetDataSetFromCommand(ocmd)

            ' The parameter was added just above, so Contains is true here; the real filters are
            ' the DBNull and empty checks. Example: if the procedure returns DBNull and the caller
            ' passed "", CurrentFileName stays empty and the lookup below runs.
            If ocmd.Parameters.Contains("@CurrentFileName") Then
                If Not IsDBNull(ocmd.Parameters("@CurrentFileName").Value) Then
                    If Not String.IsNullOrEmpty(ocmd.Parameters("@CurrentFileName").Value) Then
                        CurrentFileName = ocmd.Parameters("@CurrentFileName").Value
                    End If
                End If
            End If

            ' The fallback runs only when neither the output parameter nor the caller's incoming
            ' value supplied a name. A non-empty value passed in by the caller survives an empty
            ' output unchanged.
            If String.IsNullOrEmpty(CurrentFileName) Then
                CurrentFileName = RetrieveLastBackupFileName()
            End If

            ' Assigning to the function name sets the return value without leaving the function.
            ' Execution continues through Finally to the End log entry.
            ExecuteDatabaseBackup = True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            ' On failure, CurrentFileName keeps whatever it held when the exception occurred,
            ' which may be the caller's original value.
            ExecuteDatabaseBackup = False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

        _log.Info(String.Format("End {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

    End Function

    ''' <summary>
    ''' Reads the first column of the first row of the first result table. It returns String.Empty
    ''' when there is no table, no row or an error; an error is logged and not rethrown.
    ''' </summary>
    Public Function RetrieveLastBackupFileName() As String
        Dim ocmd As SqlClient.SqlCommand = Nothing
        Dim dsAux As Data.DataSet
        Dim CurrentFileName As String = String.Empty

        Try

            ' There is no conn parameter, so this command always reaches GetDataSetFromCommand
            ' with no connection set, even when ExecuteDatabaseBackup was given one.
            ocmd = New SqlClient.SqlCommand("[syst].[DatabaseBackup_GetLastBackupFileName]")
            ocmd.CommandType = CommandType.StoredProcedure
            dsAux = GetDataSetFromCommand(ocmd)

            If dsAux IsNot Nothing Then
                If dsAux.Tables.Count > 0 Then
                    If dsAux.Tables(0).Rows.Count > 0 Then
                        ' The cell is converted to String implicitly. A conversion failure lands
                        ' in the Catch below and leaves CurrentFileName empty.
                        CurrentFileName = dsAux.Tables(0).Rows(0)(0)
                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If dsAux IsNot Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

        Return CurrentFileName

    End Function

    ''' <summary>
    ''' Runs [syst].[ArchiveParking_MoveData] with no parameters and logs Begin and End around it;
    ''' it returns False if the call throws.
    ''' </summary>
    Public Function ExecuteAchiveMoveData(Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean

        _log.Info(String.Format("Begin {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try
            ocmd = New SqlClient.SqlCommand("[syst].[ArchiveParking_MoveData]")
            If conn IsNot Nothing Then ocmd.Connection = conn
            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.CommandTimeout = 10000         'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            ExecuteAchiveMoveData = True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            ExecuteAchiveMoveData = False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

        _log.Info(String.Format("End {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

    End Function

    ''' <summary>
    ''' Sends the rows of dtEmployees to prk.[ImportEmployees] as a Structured (table-valued)
    ''' parameter. A failure inside CreateImportTypeTable is rethrown there and caught here, so it
    ''' also yields False.
    ''' </summary>
    Public Function ExecuteImportEmployees(ByVal dtEmployees As DataTable, Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean
        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try
            ocmd = New SqlClient.SqlCommand("prk.[ImportEmployees]")
            If conn IsNot Nothing Then ocmd.Connection = conn

            ' The table is built before the command runs. If dtEmployees is Nothing or has fewer
            ' than four columns, the exception is raised here and GetDataSetFromCommand is never
            ' reached.
            ocmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeesList", SqlDbType.Structured)).Value = CreateImportTypeTable(dtEmployees)

            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.CommandTimeout = 10000    'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            Return True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            Return False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a ten-column, all-string DataTable from dtEmployees. Only the first four source
    ''' columns are copied: DBNull becomes an empty string, and columns five to ten are always
    ''' empty. Example: source row ("A1", DBNull, "X", 5) becomes ("A1", "", "X", "5", "", "", "",
    ''' "", "", "").
    ''' </summary>
    Private Function CreateImportTypeTable(ByVal dtEmployees As DataTable) As DataTable
        Dim dt As New DataTable("temp")
        Dim field01 As DataColumn = New DataColumn("Field01", System.Type.GetType("System.String"))
        Dim field02 As DataColumn = New DataColumn("Field02", System.Type.GetType("System.String"))
        Dim field03 As DataColumn = New DataColumn("Field03", System.Type.GetType("System.String"))
        Dim field04 As DataColumn = New DataColumn("Field04", System.Type.GetType("System.String"))
        Dim field05 As DataColumn = New DataColumn("Field05", System.Type.GetType("System.String"))
        Dim field06 As DataColumn = New DataColumn("Field06", System.Type.GetType("System.String"))
        Dim field07 As DataColumn = New DataColumn("Field07", System.Type.GetType("System.String"))
        Dim field08 As DataColumn = New DataColumn("Field08", System.Type.GetType("System.String"))
        Dim field09 As DataColumn = New DataColumn("Field09", System.Type.GetType("System.String"))
        Dim field10 As DataColumn = New DataColumn("Field10", System.Type.GetType("System.String"))

        ' Columns are added in Field01 to Field10 order. This matters because rows are later added
        ' as object arrays that map by position: nRow(0) goes to Field01 and nRow(9) to Field10.
        dt.Columns.Add(field01)
        dt.Columns.Add(field02)
        dt.Columns.Add(field03)
        dt.Columns.Add(field04)
        dt.Columns.Add(field05)
        dt.Columns.Add(field06)
        dt.Columns.Add(field07)
        dt.Columns.Add(field08)
        dt.Columns.Add(field09)
        dt.Columns.Add(field10)
        'ColumnsAdded

        Try
            ' Every source row must have at least four columns; row.Item(3) on a narrower table
            ' throws, and the exception is logged and rethrown. Source columns past the fourth are
            ' ignored.
            For Each row As DataRow In dtEmployees.Rows
                Dim nRow As Object() = New Object(9) {}

                If Not IsDBNull(row.Item(0)) Then
                    nRow(0) = CStr(row.Item(0))
                Else
                    nRow(0) = String.Empty
                End If
                If Not IsDBNull(row.Item(1)) Then
                    nRow(1) = CStr(row.Item(1))
                Else
                    nRow(1) = String.Empty
                End If

                If Not IsDBNull(row.Item(2)) Then
                    nRow(2) = CStr(row.Item(2))
                Else
                    nRow(2) = String.Empty
                End If

                If Not IsDBNull(row.Item(3)) Then
                    nRow(3) = CStr(row.Item(3))
                Else
                    nRow(3) = String.Empty
                End If

                ' Fields five to ten are padded with empty strings rather than left as Nothing.
                nRow(4) = String.Empty
                nRow(5) = String.Empty
                nRow(6) = String.Empty
                nRow(7) = String.Empty
                nRow(8) = String.Empty
                nRow(9) = String.Empty

                dt.Rows.Add(nRow)
            Next
        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            Throw
        Finally
            ' Clearing these locals does not remove the columns from dt, which still holds them
            ' and is returned below.
            field01 = Nothing
            field02 = Nothing
            field03 = Nothing
            field04 = Nothing
            field05 = Nothing
            field06 = Nothing
            field07 = Nothing
            field08 = Nothing
            field09 = Nothing
            field10 = Nothing
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Executes CommandText verbatim as a text batch with no parameters. conn is required by the
    ''' signature but is still checked for Nothing. True means no exception was raised.
    ''' </summary>
    Public Function ExecuteCommand(ByVal conn As SqlClient.SqlConnection, ByVal CommandText As String) As Boolean
        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try

            ocmd = New SqlClient.SqlCommand(CommandText)
            If conn IsNot Nothing Then ocmd.Connection = conn
            ocmd.CommandType = CommandType.Text
            ocmd.CommandTimeout = 10000         'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            Return True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            Return False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Moves archive data selected either by a date-time limit or by a ticket range. The ExcludeCPV
    ''' flag is passed on every call, and Begin and End log entries bracket the work.
    ''' </summary>
    Public Function ExecuteArchiveMoveDataByRange(ByVal DateTimeLimit As String, _
                                                  ByVal BeginTicket As String, _
                                                  ByVal EndTicket As String, _
                                                  Optional ByVal conn As SqlClient.SqlConnection = Nothing, _
                                                  Optional ByVal ExcludeCPV As Boolean = False) As Boolean

        _log.Info(String.Format("Begin {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try

            ocmd = New SqlClient.SqlCommand("[syst].ArchiveParking_MoveData_ByRange")
            If conn IsNot Nothing Then ocmd.Connection = conn
            ' A non-empty DateTimeLimit takes priority, and BeginTicket and EndTicket are then
            ' ignored entirely. The two ticket bounds are sent, whatever their values, only when
            ' DateTimeLimit is Nothing or "".
            If Not String.IsNullOrEmpty(DateTimeLimit) Then

                ocmd.Parameters.Add(New SqlClient.SqlParameter("@DateTimeLimit", SqlDbType.NVarChar)).Value = DateTimeLimit
            Else
                ocmd.Parameters.Add(New SqlClient.SqlParameter("@BeginTicket", SqlDbType.NVarChar)).Value = BeginTicket
                ocmd.Parameters.Add(New SqlClient.SqlParameter("@EndTicket", SqlDbType.NVarChar)).Value = EndTicket
            End If
            ocmd.Parameters.Add(New SqlClient.SqlParameter("@ExcludeCPV", SqlDbType.Bit)).Value = ExcludeCPV

            ' PropertyID comes from configuration with "1" as the default and overwrites the
            ' _PropertyID field on each call. A non-numeric value makes CInt throw, which is
            ' logged and returns False.
            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
            ' @PropertyID is sent only for values above 1. Example: config "3" sends @PropertyID =
            ' 3, while a missing setting, "1", "0" or a negative value sends nothing and leaves
            ' the procedure's default in force.
            If _PropertyID > 1 Then
                ocmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.CommandTimeout = 10000         'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            ExecuteArchiveMoveDataByRange = True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            ExecuteArchiveMoveDataByRange = False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

        _log.Info(String.Format("End {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

    End Function

    ''' <summary>
    ''' Runs [syst].[ArchiveParking_MoveData_ByRange_Revert] with the same PropertyID rule as
    ''' ExecuteArchiveMoveDataByRange and no other parameters, logging Begin and End around it.
    ''' </summary>
    Public Function ExecuteArchiveMoveDataByRangeRevert(Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean

        _log.Info(String.Format("Begin {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

        Dim ocmd As SqlClient.SqlCommand
        Dim dsAux As Data.DataSet

        Try

            ocmd = New SqlClient.SqlCommand("[syst].[ArchiveParking_MoveData_ByRange_Revert]")
            If conn IsNot Nothing Then ocmd.Connection = conn

            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
            If _PropertyID > 1 Then
                ocmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ocmd.CommandType = CommandType.StoredProcedure
            ocmd.CommandTimeout = 10000         'Default Time 30

            dsAux = GetDataSetFromCommand(ocmd)

            ExecuteArchiveMoveDataByRangeRevert = True

        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
            ExecuteArchiveMoveDataByRangeRevert = False
        Finally
            If Not ocmd Is Nothing Then ocmd.Dispose()
            ocmd = Nothing
            If Not dsAux Is Nothing Then dsAux.Dispose()
            dsAux = Nothing
        End Try

        _log.Info(String.Format("End {0} - {1}.", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))

    End Function
End Class
End Namespace
