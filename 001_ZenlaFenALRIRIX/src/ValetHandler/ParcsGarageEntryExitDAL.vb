' Records garage entry and exit movements through a stored procedure and reads them back as a
' filtered, sorted and paged table. Both methods build a SqlCommand for a val-schema procedure,
' add @PropertyID only when configuration sets it above 1, run the command through
' GetDataSetFromCommand, and dispose the command and DataSet in Finally. The write path judges
' success from a status row in the first result table together with the @RowCount output. The read
' path hands a copy of the first table to the caller and reports the total through @pRecordCount.
' Both methods log failures and rethrow them.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ValetHandler
Public Class ParcsGarageEntryExitDAL
    Inherits GenericDALv2(Of ParcsGarageEntryExit)

    ''' <summary>
    ''' Adds a parcs entry or exit 
    ''' </summary>
    ''' <param name="PGEE">Parcs Garage Entry Exit info</param>
    ''' <param name="ConnectionString">Optional argument: specify a different connection string from the db in UseDB.config file</param>
    ''' <returns>Boolean</returns>
    Public Function AddParcsGarageEntryExit(ByVal PGEE As ParcsGarageEntryExit, Optional ConnectionString As String = "") As Boolean
        Dim blnReturnedValue As Boolean
        Dim intErrorNumber As Integer
        Dim myCmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing

        Try

            ' Only the procedure name is given here; CommandType is set to StoredProcedure below,
            ' and without that the name would be sent as plain SQL text.
            myCmd = New SqlClient.SqlCommand("val.AddParcsGarageEntryExit")

            ' Declared sizes bound the strings sent: the ticket number up to 13 characters, the
            ' direction as a fixed Char(3), and the property description up to 50. SqlClient
            ' truncates longer values to the declared size.
            myCmd.Parameters.Add(New SqlParameter("@TicketNumber", Data.SqlDbType.NVarChar, 13)).Value = PGEE.TicketNumber
            myCmd.Parameters.Add(New SqlParameter("@Direction", Data.SqlDbType.Char, 3)).Value = PGEE.Direction
            myCmd.Parameters.Add(New SqlParameter("@MovementDateTime", Data.SqlDbType.DateTime)).Value = PGEE.MovementDatetime
            myCmd.Parameters.Add(New SqlParameter("@PropertyDesc", Data.SqlDbType.NVarChar, 50)).Value = PGEE.PropertyDesc
            myCmd.Parameters.Add(New SqlParameter("@RowCount", Data.SqlDbType.Int)).Direction = Data.ParameterDirection.Output
            myCmd.CommandType = Data.CommandType.StoredProcedure
            ' PropertyID is read as text with a default of "1" and converted with CType; a
            ' non-numeric setting throws, which the Catch logs and rethrows. Only values above 1
            ' add @PropertyID, so the default of 1 sends the command without it.
            _PropertyID = CType(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"), Integer)
            If _PropertyID > 1 Then
                myCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' An empty or Nothing ConnectionString selects the overload without one, so the base
            ' class's default connection is used.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                ds = GetDataSetFromCommand(myCmd, ConnectionString)
            Else
                ds = GetDataSetFromCommand(myCmd)
            End If

            ' Each structural gap (no DataSet, no tables, or an empty first table) returns False
            ' with its own log text instead of throwing.
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first table is a status row. A missing ErrorNumber
                        ' column or a DBNull value fails the conversion and goes to the Catch.
                        intErrorNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If intErrorNumber = 0 Then
                            ' @RowCount is readable only now, after execution. Example:
                            ' ErrorNumber 0 with @RowCount 1 returns True; ErrorNumber 0 with
                            ' @RowCount 0 returns False and logs a warning, not an error.
                            If myCmd.Parameters.Contains("@RowCount") Then
                                If CType(myCmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                    blnReturnedValue = True
                                Else
                                    blnReturnedValue = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            blnReturnedValue = False
                            ' For a nonzero ErrorNumber, the status row must also carry the
                            ' severity, state, procedure, line and message columns read into this
                            ' log entry.
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddParcsGarageEntryExit", ds.Tables(0).Rows(0).Item("ErrorNumber"), ds.Tables(0).Rows(0).Item("ErrorSeverity"), ds.Tables(0).Rows(0).Item("ErrorState"), ds.Tables(0).Rows(0).Item("ErrorProcedure"), ds.Tables(0).Rows(0).Item("ErrorLine"), ds.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        blnReturnedValue = False
                        _log.Error(String.Format("An error ocurred on method {0}, ParcsGarageEntryExitDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddParcsGarageEntryExit"))
                    End If

                Else
                    blnReturnedValue = False
                    _log.Error(String.Format("An error ocurred on method {0}, ParcsGarageEntryExitDAL. DS.Tables = 0, expecting > 0 ", "AddParcsGarageEntryExit"))
                End If
            Else
                blnReturnedValue = False
                _log.Error(String.Format("An error ocurred on method {0}, ParcsGarageEntryExitDAL. DS variable is nothing", "AddParcsGarageEntryExit"))
            End If
        Catch ex As Exception
            ' The exception is logged, then rethrown with Throw, which keeps the original stack
            ' trace; callers get the exception, not a False return.
            _log.Error(String.Format("An error ocurred on method {0}, ParcsGarageEntryExitDAL.", "AddParcsGarageEntryExit"), ex)
            blnReturnedValue = False
            Throw
        Finally
            ' This runs on success and on rethrow alike, so both objects are disposed before the
            ' result or the exception leaves the method.
            If myCmd IsNot Nothing Then myCmd.Dispose() : myCmd = Nothing
            If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
        End Try
        Return blnReturnedValue
    End Function

    ''' <summary>
    ''' Retrieves a list of ParcsGarageEntryExit based on the filter parameters passed.
    ''' </summary>
    ''' <param name="InOut">Filter Optional.  In In Or Out</param>
    ''' <param name="PropertyDesc">Filter Optional. Property description.</param>
    ''' <param name="BeginDate">Filter Optional. A date to use as a filter for list of ParcsGargeEntryExit to retrieve </param>
    ''' <param name="EndDate">Filter Optional. A date to use as end date to filter the list of ParcsGargaeEntryExit to retrieve</param>
    ''' <param name="PageNumber">Used as parameters for the paging results. Page number desired for greater or equal to 1.</param>
    ''' <param name="PageSize">Used as parameters for the paging results. Number of Records per Page to retrieve. 0 for all records</param>
    ''' <param name="SortFields">Used as parameters for the sorting results. </param>
    ''' <param name="SortOrder">Used as parameters for the sorting results.Sort order. Default=ASC. Valid values ASC or DESC</param>
    ''' <param name="RecordCount">Output Parameter. Total number of records returned without paging.</param>
    ''' <param name="dt">Datatable to filled with resulting records.</param>
    Public Function RetrieveParcsGarageEntryExit(InOut As String, PropertyDesc As String, BeginDate As String, EndDate As String, PageNumber As Integer, PageSize As Integer, SortFields As String, SortOrder As String, ByRef RecordCount As Integer, ByRef dt As DataTable) As Boolean
        Dim ds As DataSet = Nothing
        Dim myCmd As SqlClient.SqlCommand = Nothing


        Try

            myCmd = New SqlClient.SqlCommand("val.[RetrieveParcsGarageEntryExit]")
            myCmd.CommandType = System.Data.CommandType.StoredProcedure
            myCmd.Parameters.Clear()

            ' The caller's table is disposed and cleared first, so dt comes back as Nothing
            ' whenever no rows are found, and a table passed in must not be reused.
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If

            ' Each text filter is added only when non-empty, so Nothing or an empty string sends
            ' no such parameter. The dates travel as NVarChar text.
            If Not String.IsNullOrEmpty(PropertyDesc) Then
                myCmd.Parameters.Add("@PropertyDesc", Data.SqlDbType.NVarChar).Value = PropertyDesc
            End If

            If Not String.IsNullOrEmpty(InOut) Then
                myCmd.Parameters.Add("@InOut", Data.SqlDbType.NVarChar).Value = InOut
            End If

            If Not String.IsNullOrEmpty(BeginDate) Then
                myCmd.Parameters.Add("@BeginDate", Data.SqlDbType.NVarChar).Value = BeginDate
            End If

            If Not String.IsNullOrEmpty(EndDate) Then
                myCmd.Parameters.Add("@EndDate", Data.SqlDbType.NVarChar).Value = EndDate
            End If

            myCmd.Parameters.Add("@intPageNo", Data.SqlDbType.Int).Value = PageNumber

            ' A PageSize of -1 leaves @intPageSize out; any other value, 0 included, is passed
            ' through.
            If Not (PageSize = -1) Then
                myCmd.Parameters.Add("@intPageSize", Data.SqlDbType.Int).Value = PageSize
            End If

            ' The total is requested only for page 1. Example: PageNumber 2 sends
            ' @blnGetRecordCount = 0, and RecordCount keeps the caller's value unless
            ' @pRecordCount still comes back non-null.
            If PageNumber = 1 Then
                myCmd.Parameters.Add("@blnGetRecordCount", Data.SqlDbType.Bit).Value = 1
            Else
                myCmd.Parameters.Add("@blnGetRecordCount", Data.SqlDbType.Bit).Value = 0
            End If

            If Not String.IsNullOrEmpty(SortFields) Then
                myCmd.Parameters.Add("@strSort", Data.SqlDbType.NVarChar).Value = SortFields
            End If

            ' The sort order is sent only when sort fields are, since both parameters hinge on
            ' SortFields being non-empty.
            If Not String.IsNullOrEmpty(SortFields) Then
                myCmd.Parameters.Add("@strSortOrder", Data.SqlDbType.NVarChar).Value = SortOrder
            End If

            myCmd.Parameters.Add(New SqlClient.SqlParameter("@pRecordCount", Data.SqlDbType.Int)).Direction = Data.ParameterDirection.Output
            _PropertyID = CType(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"), Integer)
            If _PropertyID > 1 Then
                myCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ds = GetDataSetFromCommand(myCmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Copy detaches the table from ds, so it survives the DataSet being
                        ' disposed in Finally.
                        dt = ds.Tables(0).Copy()
                    End If
                End If
            End If

            If myCmd.Parameters.Contains("@pRecordCount") Then
                If Not IsDBNull(myCmd.Parameters("@pRecordCount").Value) Then
                    RecordCount = myCmd.Parameters("@pRecordCount").Value
                End If

            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveparcsGarageEntryExit"), ex)
            Throw
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If myCmd IsNot Nothing Then myCmd.Dispose()
            myCmd = Nothing
            GC.Collect()
        End Try

        ' Returns True on every path that does not throw, including an empty result; no rows show
        ' up only as dt being Nothing.
        Return True

    End Function
End Class
End Namespace
