' Reads data stream records with their parameters through [icd].[RetrieveDataStreams], runs a
' stream's own stored procedure to get one decimal value, and sends add, update or delete requests
' to icd.AddUpdateOrDeleteDataStreams. The three retrieval methods share one pattern. An optional
' filter is added to the command only when it differs from its sentinel (Integer.MinValue, or a
' date that DBHelper.IsValidSqlDateTime rejects). The first result table becomes DataStream
' objects and the second becomes DataStreamParameter children. Each method that builds a command
' logs and rethrows exceptions, and disposes the command and dataset in its Finally block.
#Region " Imports "

Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

#End Region

Namespace ICDataFlowHandler
    Public Class DataStreamsDAL
        Inherits GenericDALv2(Of DataStream)

#Region " Public Methods "
        ''' <summary>
        ''' Returns streams flagged for update, optionally limited to one location, and hands
        ''' conn_string unchanged to the inherited GetDataSetFromCommand. An empty list, not
        ''' Nothing, comes back when the procedure returns no rows.
        ''' </summary>
        Public Function RetreiveDataStreamsToBeUpdated(Optional LocationID As Integer = Integer.MinValue, Optional conn_string As String = "") As List(Of DataStream)
            Dim dss As New List(Of DataStream)
            Dim dsspar As List(Of DataStreamParameter)
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("[icd].[RetrieveDataStreams]")
                'sizes and Datatypes must match stored procedures parameters' sizes and datatypes.
                cmd.CommandType = CommandType.StoredProcedure
                ' The procedure is shared with the other retrieval methods, and this flag set to 1
                ' is the only thing that distinguishes this call from RetrieveDataStreams, which
                ' sends 0.
                cmd.Parameters.Add(New SqlParameter("@RetrieveForUpdate", SqlDbType.Bit)).Value = 1
                ' Integer.MinValue means "not supplied", so the parameter is left out and the
                ' procedure applies its own default; a real LocationID equal to Integer.MinValue
                ' cannot be requested.
                If Not LocationID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
                ds = GetDataSetFromCommand(cmd, conn_string)
                'check if return dataset is null or tables=0, if so no need to do anything
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                    ' With no rows in the first table the child table is ignored, even if it has
                    ' rows.
                    If ds.Tables(0).Rows.Count > 0 Then
                        'Parent Build
                        dss = ConnectionHelper.ConvertToList(Of DataStream)(ds.Tables(0))
                        'Child Build
                        If ds.Tables.Count > 1 Then
                            ' The second table holds parameter rows for every returned stream, and
                            ' they are matched back to their stream by DataStreamID.
                            dsspar = ConnectionHelper.ConvertToList(Of DataStreamParameter)(ds.Tables(1))
                            For Each _dss As DataStream In dss
                                Dim connectorID = _dss.DataStreamID
                                ' ToList runs the filter at once, so each stream gets its own
                                ' list, and a stream with no matching rows gets an empty list. For
                                ' example, 3 streams and 10 parameter rows cost 30 comparisons.
                                _dss.Parameters = dsspar.Where(Function(re) re.DataStreamID = connectorID).ToList()
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveDataStreamsToBeUpdated"), ex)
                dss = Nothing
                ' Rethrowing keeps the original stack trace; the caller gets the exception, not a
                ' Nothing result.
                Throw
            Finally
                ' Runs on success and on failure, so the command and dataset are released on every
                ' path.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return dss
        End Function

        Public Function RetrieveDataStreams(Optional DataStreamID As Integer = Integer.MinValue, Optional UserID As Integer = Integer.MinValue, Optional PropertyID As Integer = Integer.MinValue, Optional NearestDateTime As DateTime = Nothing) As List(Of DataStream)
            Dim dss As New List(Of DataStream)
            Dim dsspar As List(Of DataStreamParameter)
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("[icd].[RetrieveDataStreams]")
                'sizes and Datatypes must match stored procedures parameters' sizes and datatypes.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@RetrieveForUpdate", SqlDbType.Bit)).Value = 0
                If Not PropertyID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID
                If Not DataStreamID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@DataStreamID", SqlDbType.Int)).Value = DataStreamID
                If Not UserID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
                ' A DateTime left as Nothing is DateTime.MinValue; the parameter is sent only when
                ' DBHelper.IsValidSqlDateTime accepts the value.
                If DBHelper.IsValidSqlDateTime(NearestDateTime) Then cmd.Parameters.Add(New SqlParameter("@NearestDateTime", SqlDbType.DateTime)).Value = NearestDateTime
                ds = GetDataSetFromCommand(cmd)
                'check if return dataset is null or tables=0, if so no need to do anything
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        'Parent Build
                        dss = ConnectionHelper.ConvertToList(Of DataStream)(ds.Tables(0))
                        'Child Build
                        If ds.Tables.Count > 1 Then
                            dsspar = ConnectionHelper.ConvertToList(Of DataStreamParameter)(ds.Tables(1))
                            For Each _dss As DataStream In dss
                                Dim connectorID = _dss.DataStreamID
                                _dss.Parameters = dsspar.Where(Function(re) re.DataStreamID = connectorID).ToList()
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveDataStreamsToBeUpdated"), ex)
                dss = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return dss
        End Function

        ''' <summary>
        ''' Returns a single stream: the first row of the first table. When nothing matches, it
        ''' returns a new default DataStream rather than Nothing, so callers must check its fields
        ''' to detect "not found".
        ''' </summary>
        Public Function RetreiveDataStream(Optional DataStreamID As Integer = Integer.MinValue, Optional UserID As Integer = Integer.MinValue, Optional PropertyID As Integer = Integer.MinValue, Optional NearestDateTime As DateTime = Nothing, Optional LocationID As Integer = Integer.MinValue) As DataStream
            Dim ds As New DataStream
            Dim cmd As SqlCommand = Nothing
            Dim _DS As DataSet = Nothing
            Try
                cmd = New SqlCommand("[icd].[RetrieveDataStreams]")
                'sizes and Datatypes must match stored procedures parameters' sizes and datatypes.
                cmd.CommandType = CommandType.StoredProcedure
                ' The same sentinels as the list methods apply, with LocationID as an extra
                ' filter.
                If Not DataStreamID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@DataStreamID", SqlDbType.Int)).Value = DataStreamID
                If Not UserID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
                If Not PropertyID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID
                If Not LocationID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
                If DBHelper.IsValidSqlDateTime(NearestDateTime) Then cmd.Parameters.Add(New SqlParameter("@NearestDateTime", SqlDbType.DateTime)).Value = NearestDateTime
                cmd.Parameters.Add(New SqlParameter("@RetrieveForUpdate", SqlDbType.Bit)).Value = 0
                _DS = GetDataSetFromCommand(cmd)
                'check if return dataset is null or tables=0, if so no need to do anything
                If Not _DS Is Nothing AndAlso _DS.Tables.Count > 0 Then
                    'Parent Build
                    If _DS.Tables(0).Rows.Count > 0 Then
                        'Parent Build
                        ds = ConnectionHelper.ConvertToList(Of DataStream)(_DS.Tables(0))(0)
                        'Child Build
                        If _DS.Tables.Count > 1 Then ds.Parameters = ConnectionHelper.ConvertToList(Of DataStreamParameter)(_DS.Tables(1))
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveDataStreamsToBeUpdated"), ex)
                ds = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If _DS IsNot Nothing Then
                    _DS.Dispose()
                    _DS = Nothing
                End If
            End Try
            Return ds
        End Function
        ''' <summary>
        ''' Executes the stored procedure named in DataStream.DataStreamMethodName and returns the
        ''' first cell of its result. ParametersUsed is ByRef and has one "name='value'," entry
        ''' prepended for each typed parameter. The result is 0 when there is not exactly one row,
        ''' and Decimal.MinValue when the cell is not numeric.
        ''' </summary>
        Public Function RetreiveDataStreamsValueFromSQLServer(ByVal [Property] As [Property], ByVal DataStream As DataStream, ByRef ParametersUsed As String, Optional conn_string As String = "", Optional sqlconn As SqlConnection = Nothing) As Decimal
            Dim dss As New List(Of DataStream)
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Dim _value As Decimal
            Dim cnn As SqlConnection = Nothing
            Try
                cmd = New SqlCommand(DataStream.DataStreamMethodName)

                ' Connection precedence: the Property's connection string, then conn_string, then
                ' the default string when no sqlconn is given, and finally the caller's sqlconn.
                If [Property] IsNot Nothing Then
                    ' A connection opened here is held in cnn and disposed in Finally.
                    cnn = New SqlConnection([Property].ConnectionGenericString)
                    cnn.Open()
                    cmd.Connection = cnn
                ElseIf Not String.IsNullOrEmpty(conn_string) Then
                    Dim helper As New ConnectionHelperV2()
                    cnn = New SqlConnection(conn_string)
                    cnn.Open()
                    cmd.Connection = cnn
                    'Dataflow needs a initial connection, so this is used since upload datastreamvalue & others methods are connection sensitive.
                ElseIf sqlconn Is Nothing Then
                    Dim helper As New ConnectionHelperV2()
                    cnn = New SqlConnection(helper.DefaultConnectionString)
                    cnn.Open()
                    cmd.Connection = cnn

                Else
                    ' The caller's connection is not assigned to cnn, so it is never disposed here
                    ' and remains the caller's to manage.
                    cmd.Connection = sqlconn
                End If


                cmd.CommandType = CommandType.StoredProcedure
                ' DeriveParameters asks the server for the procedure's parameter list, so values
                ' below are assigned by name. A DataStreamParameter.ParameterName that does not
                ' match a derived name exactly, including the @ prefix, makes the collection
                ' indexer throw.
                SqlCommandBuilder.DeriveParameters(cmd)
                'Fix 2018-11-21
                If cmd.Parameters.Contains("@UseFromICDataFlow") Then
                    cmd.Parameters("@UseFromICDataFlow").Value = 1
                End If
                _log.Info("ParameterCount = " & DataStream.Parameters.Count)
                For Each par As ZenlaFen.BRAMEVEX_Objects.DataStreamParameter In DataStream.Parameters
                    ' The type is matched case-insensitively. Any other type string is skipped:
                    ' its derived parameter gets no value and it does not appear in
                    ' ParametersUsed.
                    Select Case par.ParameterType.ToUpper()
                        Case "STRING"
                            ' Entries are prepended. Starting from an empty ParametersUsed, @A=5
                            ' then @B=x gives "@B='x',@A='5',". Only this branch writes
                            ' ParametersUsed before assigning the value and logs it.
                            ParametersUsed = String.Format("{0}='{1}',{2}", par.ParameterName, CStr(par.ParameterValue), ParametersUsed)
                            _log.Info("ParametersUsed = " & ParametersUsed)
                            cmd.Parameters(par.ParameterName).Value = CStr(par.ParameterValue)
                        Case "INTEGER"
                            ' The conversion runs before ParametersUsed is updated, so a value
                            ' that cannot convert throws without being recorded.
                            cmd.Parameters(par.ParameterName).Value = CInt(par.ParameterValue)
                            ParametersUsed = String.Format("{0}='{1}',{2}", par.ParameterName, CStr(par.ParameterValue), ParametersUsed)
                        Case "BYTE"
                            cmd.Parameters(par.ParameterName).Value = CByte(par.ParameterValue)
                            ParametersUsed = String.Format("{0}='{1}',{2}", par.ParameterName, CStr(par.ParameterValue), ParametersUsed)
                        Case "DATETIME"
                            cmd.Parameters(par.ParameterName).Value = CDate(par.ParameterValue)
                            ParametersUsed = String.Format("{0}='{1}',{2}", par.ParameterName, CStr(par.ParameterValue), ParametersUsed)

                    End Select
                Next


                ' The count includes every derived parameter, such as the return value, not just
                ' those set from the stream.
                _log.Info("ParametersSentCount = " & cmd.Parameters.Count)
                For Each par As SqlParameter In cmd.Parameters
                    _log.Info("ParameterSent = " & par.ParameterName)
                Next

                ds = GetDataSetFromCommandButDontCloseConnection(cmd)
                'check if return dataset is null or tables=0, if so no need to do anything
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then

                    If ds.Tables(0).Rows.Count > 0 Then
                        ' A result with two or more rows leaves _value at its default of 0.
                        If ds.Tables(0).Rows.Count = 1 Then
                            Dim temp As String
                            temp = ds.Tables(0).Rows(0)(0).ToString
                            ' A DBNull cell becomes an empty string, which is not numeric and so
                            ' yields Decimal.MinValue. "12.5" yields 12.5.
                            _value = IIf(IsNumeric(temp), temp, Decimal.MinValue)
                        End If
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetreiveDataStreamsValueFromSQLServer"), ex)
                dss = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                ' Only a connection created in this method is disposed; a caller-supplied sqlconn
                ' stays open.
                If cnn IsNot Nothing Then cnn.Dispose()
            End Try
            Return _value
        End Function

        ''' <summary>
        ''' Passes Nothing for the Property, so the connection comes from conn_string, the default
        ''' string or sqlconn.
        ''' </summary>
        Public Function RetreiveDataStreamsValueFromSQLServer(ByVal DataStream As DataStream, ByRef ParametersUsed As String, Optional conn_string As String = "", Optional sqlconn As SqlConnection = Nothing) As Decimal
            Return RetreiveDataStreamsValueFromSQLServer(Nothing, DataStream, ParametersUsed, conn_string, sqlconn)

        End Function

        Public Function AddUpdateOrDeleteDatastream(ByRef DataStream As DataStream, UserName As String, Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
            Dim result As Boolean
            Dim ErrorNum As Integer
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("icd.AddUpdateOrDeleteDataStreams")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@DatastreamID", SqlDbType.Int)).Value = DataStream.DataStreamID
                ' Not binds tighter than And, so this reads "Action is neither 3 nor 5". Only
                ' those two actions skip the detail fields and send just the ID, action, user name
                ' and outputs.
                If Not Action = 3 And Not Action = 5 Then
                    ' Each detail field is sent only when its string form is non-empty; omitted
                    ' fields fall back to the procedure's defaults.
                    If Not String.IsNullOrEmpty(DataStream.PropertyID) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = DataStream.PropertyID
                    If Not String.IsNullOrEmpty(DataStream.LocationID) Then cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = DataStream.LocationID
                    If Not String.IsNullOrEmpty(DataStream.UserID) Then cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = DataStream.UserID
                    If Not String.IsNullOrEmpty(DataStream.DataStreamName) Then cmd.Parameters.Add(New SqlParameter("@DataStreamName", SqlDbType.NVarChar)).Value = DataStream.DataStreamName
                    If Not String.IsNullOrEmpty(DataStream.DataStreamDesc) Then cmd.Parameters.Add(New SqlParameter("@DataStreamDesc", SqlDbType.NVarChar)).Value = DataStream.DataStreamDesc
                    ' Every request that carries detail fields marks the stream as custom.
                    cmd.Parameters.Add(New SqlParameter("@IsCustom", SqlDbType.Bit)).Value = 1
                    If Not String.IsNullOrEmpty(DataStream.DataStreamFormula) Then cmd.Parameters.Add(New SqlParameter("@DataStreamFormula", SqlDbType.NVarChar)).Value = DataStream.DataStreamFormula

                End If

                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Both output parameters are read back from cmd after the helper returns.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ds = GetDataSetFromCommand(cmd)
                If Not (ds Is Nothing) Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The first row must carry an ErrorNumber column. A missing column or
                            ' DBNull throws here and goes to the Catch block, which logs and
                            ' rethrows.
                            ErrorNum = CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), Integer)
                            If ErrorNum = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CType(cmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                        result = True
                                        If Action = 1 Then
                                            ' Only Action 1 writes the new identity back into the
                                            ' caller's DataStream.
                                            If cmd.Parameters.Contains("@Identity") Then DataStream.DataStreamID = CType(cmd.Parameters("@Identity").Value, Integer)
                                        End If
                                    Else
                                        result = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                result = False
                                ErrorId = ErrorNum
                                ' Reads all six error columns; if any is missing, the same Catch
                                ' path is taken.
                                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDatastreams", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            result = False
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                        End If
                    Else
                        result = False
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                    End If
                Else
                    result = False
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing", "AddUpdateOrDeleteDatastreams"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL.", "AddUpdateOrDeleteDatastreams"), ex)
                result = False
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return result
        End Function

#End Region


    End Class


End Namespace
