' Reads and writes property records through stored procedures in the icd schema, building on
' GenericDALv2, which supplies GetDataSetFromCommand, ConvertToList and the _log logger used
' throughout. RetreiveProperties returns filtered properties as objects. SynchronizeProperties
' loads every property, fetches the pending data streams once through DataStreamsDAL, groups them
' by PropertyID, reads a value for each stream and stores it as a history row through
' DataStreamsHistoryDAL. AddUpdateOrDeleteProperty sends one write whose kind is chosen by Action,
' then judges success from a result row and output parameters.
Imports System.Data
Imports System.Data.SqlClient
Imports CommonUtilities


Namespace ICDataFlowHandler
    ''' <summary>
    ''' Each method builds its own SqlCommand and hands it to the inherited GetDataSetFromCommand,
    ''' so no command or dataset is shared between calls.
    ''' </summary>
    Public Class PropertyDAL
        Inherits GenericDALv2(Of BRAMEVEX_Objects.Property)

        Public Function RetreiveProperties(Optional ByVal PropertyID As Integer = Integer.MinValue, Optional ByVal UserID As Integer = Integer.MinValue) As List(Of BRAMEVEX_Objects.Property)
            Dim Properties As List(Of BRAMEVEX_Objects.Property) = New List(Of BRAMEVEX_Objects.Property)
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try
                cmd = New SqlCommand("[icd].[RetrieveProperties]")
                cmd.CommandType = CommandType.StoredProcedure

                ' Integer.MinValue marks an argument as not supplied, so that parameter is left
                ' off the call entirely; as a result, MinValue itself can never be used as a real
                ' filter value.
                If Not PropertyID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID
                If Not UserID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

                ds = MyBase.GetDataSetFromCommand(cmd)

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Only the first table of the result is mapped to Property objects; any
                        ' further tables are ignored.
                        Properties = ConvertToList(Of BRAMEVEX_Objects.Property)(ds.Tables(0))
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveDataStreamsToBeUpdated"), ex)
                Properties = Nothing
                Throw
            Finally
                ' Disposal runs on both the normal and the rethrow path, so the command and
                ' dataset are released even when the caller receives the exception.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then ds.Dispose()
                ds = Nothing
            End Try

            Return Properties
        End Function


        ''' <summary>
        ''' Per-stream failures are logged and skipped, so one bad stream does not stop the rest; a
        ''' failure while loading properties or streams is logged and rethrown.
        ''' </summary>
        Public Sub SynchronizeProperties()

            Dim properties As List(Of BRAMEVEX_Objects.Property) = New List(Of BRAMEVEX_Objects.Property)
            Dim datastreams As List(Of BRAMEVEX_Objects.DataStream) = New List(Of BRAMEVEX_Objects.DataStream)
            Dim dataStreamsDAL As DataStreamsDAL = New DataStreamsDAL
            Dim datastreamHistoryDAL As New DataStreamsHistoryDAL()
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing


            Try
                ' No parameters are added, unlike RetreiveProperties, so the procedure runs
                ' without any property or user filter.
                cmd = New SqlCommand("[icd].[RetrieveProperties]")
                cmd.CommandType = CommandType.StoredProcedure


                ds = MyBase.GetDataSetFromCommand(cmd)

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The data-stream list is fetched only after properties are found, and
                        ' only once, then split in memory per property instead of queried per
                        ' property.
                        properties = ConvertToList(Of BRAMEVEX_Objects.Property)(ds.Tables(0))

                        'Retrieve List of datastreams
                        datastreams = dataStreamsDAL.RetreiveDataStreamsToBeUpdated(Integer.MinValue, "")

                        For Each PPT As BRAMEVEX_Objects.Property In properties
                            ' The ID is copied into a local so the lambda below compares against a
                            ' plain value for the current property.
                            Dim PropertyID As Integer = PPT.PropertyID
                            PPT.DataStreamsToBeUpdated = datastreams.Where(Function(re) re.PropertyID = PropertyID).ToList

                            ' Properties with no matching streams get an empty list and are
                            ' skipped.
                            If PPT.DataStreamsToBeUpdated IsNot Nothing AndAlso PPT.DataStreamsToBeUpdated.Count > 0 Then

                                For Each DST As BRAMEVEX_Objects.DataStream In PPT.DataStreamsToBeUpdated
                                    ' The inner Try makes each stream independent: an exception
                                    ' from reading or saving one stream is logged with its name
                                    ' and method name, and the loop moves on to the next stream.
                                    Try
                                        ' The value starts at 0 and is only replaced in the
                                        ' SQLServer branch before being written to history.
                                        Dim value As Decimal = 0
                                        Dim UserName As String = String.Empty
                                        Select Case PPT.ConnectionTypeID
                                            Case BRAMEVEX_DataAcquisition.ConnectionType.SQLServer
                                                value = dataStreamsDAL.RetreiveDataStreamsValueFromSQLServer(PPT, DST, UserName, "", Nothing)
                                            Case BRAMEVEX_DataAcquisition.ConnectionType.PropertyHTTPConnection
                                        End Select

                                        ' A history row is created for every stream whose read and
                                        ' save both complete, carrying the stream ID and the value
                                        ' read.
                                        Dim dsh As New BRAMEVEX_Objects.DataStreamHistory
                                        dsh.DataStreamID = DST.DataStreamID
                                        dsh.Value = value
                                        dsh.ForceUpdate = True
                                        ' A fixed account name is passed as the first user
                                        ' argument, together with the UserName variable.
                                        datastreamHistoryDAL.AddDataStreamHistory(dsh, "ICDDataFlow_usr", UserName)

                                    Catch ex As Exception
                                        _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler. DataStream:{1}, DataStreamMethodName{2}", "RetreivePropertiesWithDataStreamToBeUpdated", DST.DataStreamName, DST.DataStreamMethodName), ex)
                                    End Try
                                Next
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveDataStreamsToBeUpdated"), ex)
                properties = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then ds.Dispose()
                ds = Nothing
            End Try

        End Sub

        Public Function AddUpdateOrDeleteProperty(ByRef [Property] As BRAMEVEX_Objects.Property, Action As Integer, UserName As String) As Boolean
            Dim _Result As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing

            Try
                cmd = New SqlCommand("icd.AddUpdateOrDeleteProperty")
                cmd.CommandType = CommandType.StoredProcedure
                ' The ID is sent for every action, including insert, where the procedure reports
                ' the new key through @Identity.
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = [Property].PropertyID

                'for delete action, we only need the id, for update and insert we need all fields.
                If Action <> BRAMEVEX_Objects.Common.Action.Delete Then
                    ' Delete sends only the ID, action, user name and output parameters; insert
                    ' and update also send the descriptive and connection fields.
                    cmd.Parameters.Add(New SqlParameter("@PropertyName", SqlDbType.NVarChar)).Value = [Property].PropertyName
                    cmd.Parameters.Add(New SqlParameter("@PropertyDesc", SqlDbType.NVarChar)).Value = [Property].PropertyDesc
                    cmd.Parameters.Add(New SqlParameter("@ConnectionTypeID", SqlDbType.TinyInt)).Value = [Property].ConnectionTypeID
                    cmd.Parameters.Add(New SqlParameter("@ConnectionGenericString", SqlDbType.NVarChar)).Value = [Property].ConnectionGenericString
                End If

                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Both output parameters are read from cmd after execution, so the same command
                ' object must be the one the base class runs.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                Dim ds As DataSet = MyBase.GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The procedure is expected to return a row with ErrorNumber and
                            ' related columns; 0 means the statement succeeded.
                            ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")

                            If ErrorNumber = 0 Then
                                ' A DBNull in @RowCount would make CInt throw, which lands in the
                                ' Catch below and is rethrown.
                                If cmd.Parameters.Contains("@RowCount") AndAlso CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    _Result = True

                                    If Action = BRAMEVEX_Objects.Common.Action.Insert Then
                                        If cmd.Parameters.Contains("@Identity") Then
                                            ' Only inserts copy @Identity back; updates and
                                            ' deletes leave PropertyID as sent.
                                            [Property].PropertyID = CInt(cmd.Parameters("@Identity").Value)
                                        End If
                                    End If
                                Else
                                    _Result = False
                                    ' For example, an update or delete naming an ID that matches
                                    ' no row returns False with a warning, not an error.
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            Else
                                _Result = False
                                ' All error columns from the result row are written to the log so
                                ' the database failure can be traced.
                                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteProperty", ds.Tables(0).Rows(0)("ErrorNumber"), ds.Tables(0).Rows(0)("ErrorSeverity"), ds.Tables(0).Rows(0)("ErrorState"), ds.Tables(0).Rows(0)("ErrorProcedure"), ds.Tables(0).Rows(0)("ErrorLine"), ds.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            _Result = False
                            _log.Error(String.Format("An error ocurred on method {0}, PropertyDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteProperty"))
                        End If
                    Else
                        _Result = False
                        _log.Error(String.Format("An error ocurred on method {0}, PropertyDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteProperty"))
                    End If
                Else
                    _Result = False
                    _log.Error(String.Format("An error ocurred on method {0}, PropertyDAL. DS variable is nothing", "AddUpdateOrDeleteProperty"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, PropertyDAL.", "AddUpdateOrDeleteProperty"), ex)
                _Result = False
                ' Logged exceptions are still rethrown, so callers see them rather than a False
                ' result.
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return _Result
        End Function


    End Class
End Namespace
