Imports System.Data
Imports System.Data.SqlClient
Imports CommonUtilities


Namespace ICDataFlowHandler
    ''' <summary>
    ''' Data access for the locations of monitored properties, including how often each location's
    ''' readings are fetched.
    ''' </summary>
    Public Class LocationDAL
        Inherits GenericDALv2(Of BRAMEVEX_Objects.ICDFLocation)

        ''' <summary>
        ''' Uses the same Integer.MinValue rule for its three optional filters. Only the filters
        ''' that were given are sent to the procedure.
        ''' </summary>
        Public Function RetreiveLocations(Optional ByVal LocationID As Integer = Integer.MinValue, Optional ByVal PropertyID As Integer = Integer.MinValue, Optional ByVal UserID As Integer = Integer.MinValue) As List(Of BRAMEVEX_Objects.ICDFLocation)
            ' The list starts empty, so a call whose procedure returns no data set, no table or no
            ' rows gives back an empty list, not Nothing. A caller only sees no list when an
            ' exception is rethrown.
            Dim Locations As List(Of BRAMEVEX_Objects.ICDFLocation) = New List(Of BRAMEVEX_Objects.ICDFLocation)
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try
                ' The command is built without a connection. It is handed to the base class's
                ' GetDataSetFromCommand to run.
                cmd = New SqlCommand("[icd].[RetrieveLocations]")
                cmd.CommandType = CommandType.StoredProcedure

                ' For example, RetreiveLocations(PropertyID:=7) sends only @PropertyID = 7, and
                ' the other two filters are left for the procedure to treat as absent.
                ' Integer.MinValue itself can never be used as a filter value, because it means
                ' "not given".
                If Not LocationID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
                If Not PropertyID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID
                If Not UserID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

                ds = MyBase.GetDataSetFromCommand(cmd)

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Only the first table is read, and ConvertToList maps its rows to
                        ' ICDFLocation objects. Any further tables from the procedure are ignored.
                        Locations = ConvertToList(Of BRAMEVEX_Objects.ICDFLocation)(ds.Tables(0))
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveLocations"), ex)
                Locations = Nothing
                Throw
            Finally
                ' The Finally block disposes the command and the data set on both the success and
                ' the failure path.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then ds.Dispose()
                ds = Nothing
            End Try

            Return Locations
        End Function


        Public Function UpdateLocationSettings(LocationID As Integer, RecurrenceRetrievalSeconds As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
            Dim _Result As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing

            Try
                cmd = New SqlCommand("icd.UpdateLocationSettings")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
                ' The interval is in seconds, so 300 means a fetch every 5 minutes. No range check
                ' is made here, and the value is passed to the procedure as given.
                cmd.Parameters.Add(New SqlParameter("@RecurrenceRetrievalSeconds", SqlDbType.Int)).Value = RecurrenceRetrievalSeconds
                ' @RowCount is an output parameter, so its value is read from the command only
                ' after GetDataSetFromCommand has run it.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                Dim ds As DataSet = MyBase.GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' A DBNull ErrorNumber makes CInt throw, which ends in the catch block
                            ' and is rethrown.
                            ErrorNumber = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            ' For example, ErrorNumber 0 with @RowCount 1 gives True. ErrorNumber
                            ' 0 with @RowCount 0 gives False, and only a warning is logged.
                            If ErrorNumber = 0 Then
                                ' @RowCount is always added above, so this check passes and the
                                ' returned count decides the result.
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' A DBNull @RowCount makes CInt throw, which ends in the catch
                                    ' block and is rethrown.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        _Result = True
                                    Else
                                        _Result = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                _Result = False
                                ' ErrorId is ByRef, so the caller receives the procedure's error
                                ' number along with the False result.
                                ErrorId = ErrorNumber
                                ' Six error columns are read from the first row. CStr on a DBNull
                                ' column throws, which sends control to the catch block instead of
                                ' logging.
                                _log.Error(String.Format("An error ocurred on method {0}, LocationDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "UpdateLocationSettings", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                            End If
                        Else
                            ' Each of the three shape checks logs its own message, so the log
                            ' shows whether the data set, the table or the rows were missing. None
                            ' of them sets ErrorId.
                            _Result = False
                            _log.Error(String.Format("An error ocurred on method {0}, LocationDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "UpdateLocationSettings"))
                        End If
                    Else
                        _Result = False
                        _log.Error(String.Format("An error ocurred on method {0}, LocationDAL. DS.Tables = 0, expecting > 0 ", "UpdateLocationSettings"))
                    End If
                Else
                    _Result = False
                    _log.Error(String.Format("An error ocurred on method {0}, LocationDAL. DS variable is nothing", "UpdateLocationSettings"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, LocationDAL.", "UpdateLocationSettings"), ex)
                _Result = False
                Throw
            Finally
                ' The command is disposed on every path, including when the exception is rethrown.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return _Result
        End Function


    End Class
End Namespace
