' Handles data access for thresholds and for threshold alerts through four stored procedures in
' the icd schema: two reads and two writes. All of them run through the inherited
' GetDataSetFromCommand. The reads turn each optional filter into a parameter only when the caller
' passes something other than the MinValue sentinel, and map the first result table with
' ConnectionHelper.ConvertToList. The writes send an action code with the record, then decide
' success from a status row plus the @RowCount output. When the action is 1 they copy @Identity
' back into the caller's object. Exceptions are logged to the inherited _log and rethrown, while
' empty or failed status results come back as False.
Imports System.Data.Common
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Data.SqlClient

Namespace ICDataFlowHandler

    ''' ************************************************************************************************
    ''' <summary>
    ''' This class is designed to server as a DAL Data Access Layer. The purpose of this class is to
    ''' manage all data access requests such as queries and exports used by end users within BRAMEVEX. This
    ''' class as well may be used for INTERNAL applications to query the database.
    ''' </summary>
    ''' ************************************************************************************************
    Public Class ThresholdDAL
        Inherits CommonUtilities.GenericDALv2(Of ZenlaFen.BRAMEVEX_Objects.Threshold)

#Region "Thresholds Operations"

        Public Function RetreiveThresholds(Optional ByVal ThresholdID As Int32 = System.Int32.MinValue, Optional ByVal DatastreamID As Int32 = System.Int32.MinValue) As List(Of ZenlaFen.BRAMEVEX_Objects.Threshold)
            Dim result As New List(Of ZenlaFen.BRAMEVEX_Objects.Threshold)
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try

                cmd = New SqlCommand("[icd].[RetrieveThresholds]")
                cmd.CommandType = CommandType.StoredProcedure

                If Not ThresholdID.Equals(Int32.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@ThresholdID", SqlDbType.Int)).Value = ThresholdID

                If Not DatastreamID.Equals(Int32.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@DatastreamID", SqlDbType.Int)).Value = DatastreamID

                DS = GetDataSetFromCommand(cmd)

                ' Each level is checked before it is indexed. An empty result therefore returns
                ' the empty list created above instead of Nothing or an exception.
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            result = ConnectionHelper.ConvertToList(Of ZenlaFen.BRAMEVEX_Objects.Threshold)(DS.Tables(0))
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The exception is logged and rethrown, so callers never receive a result from a
                ' failed read.
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler." _
                  , "RetreiveThresholds"), ex)
                result = Nothing
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                ' Runs on success and on rethrow. The dataset is disposed only after its rows have
                ' been copied into result.
                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try

            Return result

        End Function

        Function AddUpdateOrDeleteThreshold(ByRef Threshold As ZenlaFen.BRAMEVEX_Objects.Threshold, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
            Dim ret As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing
            Try

                cmd = New SqlCommand("icd.AddUpdateOrDeleteThresholds")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlParameter("@ThresholdID", SqlDbType.Int)).Value = Threshold.ThresholdID


                ' Actions 3 and 5 send only @ThresholdID with the common parameters below. For
                ' other actions, each detail field is added only when String.IsNullOrEmpty reports
                ' it non-empty. An omitted field reaches the procedure as an absent parameter
                ' rather than as NULL, so the procedure must accept it being missing.
                If Not Action = 3 And Not Action = 5 Then
                    If Not String.IsNullOrEmpty(Threshold.DatastreamID) Then _
                        cmd.Parameters.Add(New SqlParameter("@DatastreamID", SqlDbType.Int)).Value = Threshold.DatastreamID
                    If Not String.IsNullOrEmpty(Threshold.Name) Then _
                        cmd.Parameters.Add(New SqlParameter("@Name", SqlDbType.NVarChar)).Value = Threshold.Name
                    If Not String.IsNullOrEmpty(Threshold.Operation) Then _
                        cmd.Parameters.Add(New SqlParameter("@Operation", SqlDbType.NVarChar)).Value = Threshold.Operation
                    If Not String.IsNullOrEmpty(Threshold.Value) Then _
                        cmd.Parameters.Add(New SqlParameter("@Value", SqlDbType.Decimal)).Value = Threshold.Value
                    If Not String.IsNullOrEmpty(Threshold.Value2) Then _
                        cmd.Parameters.Add(New SqlParameter("@Value2", SqlDbType.Decimal)).Value = Threshold.Value2
                    If Not String.IsNullOrEmpty(Threshold.PercentageValue) Then _
                        cmd.Parameters.Add(New SqlParameter("@PercentageValue", SqlDbType.Int)).Value = Threshold.PercentageValue
                    If Not String.IsNullOrEmpty(Threshold.ColorHex) Then _
                        cmd.Parameters.Add(New SqlParameter("@ColorHex", SqlDbType.NVarChar)).Value = Threshold.ColorHex

                End If
                ' @Action, both outputs and @UserName are added for every action, after any detail
                ' fields.
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ' Output parameters are read from cmd after this call, so this call must have
                ' executed the procedure completely before the @RowCount check below.
                Dim DS As DataSet = GetDataSetFromCommand(cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table is read as a status row whose
                            ' ErrorNumber is 0 on success. Any other value takes the error branch.
                            ErrorNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If cmd.Parameters("@RowCount").Value > 0 Then
                                        ret = True
                                        ' For example, Action 1 with @RowCount 1 and @Identity 40
                                        ' sets ThresholdID to 40 and returns True. Any other
                                        ' action with a positive row count returns True and leaves
                                        ' the ID as sent.
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                Threshold.ThresholdID = cmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        ' A clean run that affected no rows is reported as False
                                        ' but logged only as a warning, and ErrorId stays
                                        ' unchanged.
                                        ret = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                ret = False
                                ' The procedure's error number is handed back to the caller, and
                                ' the full status row (number, severity, state, procedure, line,
                                ' message) is logged.
                                ErrorId = ErrorNumber
                                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} " _
                                   , "AddUpdateOrDeleteDatastreams", DS.Tables(0).Rows(0)("ErrorNumber"), DS.Tables(0).Rows(0)("ErrorSeverity"), _
                                  DS.Tables(0).Rows(0)("ErrorState"), DS.Tables(0).Rows(0)("ErrorProcedure"), DS.Tables(0).Rows(0)("ErrorLine"), _
                                  DS.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' No rows, no tables and no dataset each return False and log an error
                            ' without raising, so the caller sees the same False as for a zero row
                            ' count.
                            ret = False
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 " _
                                 , "AddUpdateOrDeleteDatastream"))
                        End If
                    Else
                        ret = False
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 " _
                              , "AddUpdateOrDeleteDatastream"))

                    End If
                Else
                    ret = False
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing " _
                          , "AddUpdateOrDeleteDatastreams"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL." _
                        , "AddUpdateOrDeleteDatastreams"), ex)
                ret = False
                ' Rethrowing means the False assigned just above never reaches the caller on this
                ' path.
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            ' Assigning to the function name sets the return value; only the non-exception paths
            ' get here.
            AddUpdateOrDeleteThreshold = ret

        End Function


#End Region

#Region "Thresholds Alerts Operations"
        Public Function RetrieveThresholdAlerts(Optional ByVal ThresholdAlertID As Int64 = System.Int64.MinValue, Optional ByVal ThresholdID As Int32 = System.Int32.MinValue, Optional ByVal UserID As Int32 = System.Int32.MinValue, Optional ByVal PropertyID As Int32 = System.Int32.MinValue) As List(Of ZenlaFen.BRAMEVEX_Objects.ThresholdAlert)
            Dim result As New List(Of ZenlaFen.BRAMEVEX_Objects.ThresholdAlert)
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try

                cmd = New SqlCommand("[icd].[RetrieveThresholdAlerts]")
                cmd.CommandType = CommandType.StoredProcedure

                If Not ThresholdAlertID.Equals(Int64.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@ThresholdAlertID", SqlDbType.BigInt)).Value = ThresholdAlertID

                If Not ThresholdID.Equals(Int32.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@ThresholdID", SqlDbType.Int)).Value = ThresholdID

                If Not UserID.Equals(Int32.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

                If Not PropertyID.Equals(Int32.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID

                DS = GetDataSetFromCommand(cmd)

                ' An empty or missing result leaves the empty list in place, so callers can
                ' iterate the return value without a Nothing check on success.
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            result = ConnectionHelper.ConvertToList(Of ZenlaFen.BRAMEVEX_Objects.ThresholdAlert)(DS.Tables(0))
                        End If
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler." _
                  , "RetreiveThresholds"), ex)
                ' The failure is logged, then rethrown unchanged to the caller.
                result = Nothing
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                ' The dataset is disposed only after ConvertToList has already produced result
                ' from it.
                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try

            Return result

        End Function

        Function AddUpdateOrDeleteThresholdAlert(ByRef ThresholdAlert As ZenlaFen.BRAMEVEX_Objects.ThresholdAlert, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
            Dim ret As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing
            Try

                cmd = New SqlCommand("icd.AddUpdateOrDeleteThresholds_Alerts")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlParameter("@ThresholdAlertID", SqlDbType.BigInt)).Value = ThresholdAlert.ThresholdAlertID


                ' For actions other than 3 and 5, the two Boolean flags are always sent. The
                ' description, threshold ID, contact lists and message are sent only when
                ' non-empty. So an alert can be saved with IsBySMS True and no @SMSList parameter
                ' at all.
                If Not Action = 3 And Not Action = 5 Then
                    If Not String.IsNullOrEmpty(ThresholdAlert.ThresholdAlertDesc) Then _
                        cmd.Parameters.Add(New SqlParameter("@ThresholdAlertDesc", SqlDbType.NVarChar)).Value = ThresholdAlert.ThresholdAlertDesc
                    If Not String.IsNullOrEmpty(ThresholdAlert.ThresholdID) Then _
                        cmd.Parameters.Add(New SqlParameter("@ThresholdID", SqlDbType.Int)).Value = ThresholdAlert.ThresholdID


                    cmd.Parameters.Add(New SqlParameter("@IsBySMS", SqlDbType.Bit)).Value = ThresholdAlert.IsBySMS
                    If Not String.IsNullOrEmpty(ThresholdAlert.SMSList) Then _
                       cmd.Parameters.Add(New SqlParameter("@SMSList", SqlDbType.NVarChar)).Value = ThresholdAlert.SMSList


                    cmd.Parameters.Add(New SqlParameter("@IsByEmail", SqlDbType.Bit)).Value = ThresholdAlert.IsByEmail
                    If Not String.IsNullOrEmpty(ThresholdAlert.EmailList) Then _
                       cmd.Parameters.Add(New SqlParameter("@EmailList", SqlDbType.NVarChar)).Value = ThresholdAlert.EmailList

                    If Not String.IsNullOrEmpty(ThresholdAlert.Message) Then _
                       cmd.Parameters.Add(New SqlParameter("@Message", SqlDbType.NVarChar)).Value = ThresholdAlert.Message

                End If
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' @Identity is declared BigInt to match the 64-bit ThresholdAlertID it is copied
                ' into.
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.BigInt)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                Dim DS As DataSet = GetDataSetFromCommand(cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The status row's ErrorNumber decides the branch: 0 goes on to the
                            ' row-count check, and anything else is reported through ErrorId.
                            ErrorNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If cmd.Parameters("@RowCount").Value > 0 Then
                                        ret = True
                                        ' Only Action 1 copies @Identity back. Other actions with
                                        ' a positive row count return True and leave
                                        ' ThresholdAlertID as it was sent.
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                ThresholdAlert.ThresholdAlertID = cmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        ret = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                ' The non-zero error number reaches the caller through the ByRef
                                ' ErrorId, and the status row's details go to the log.
                                ret = False
                                ErrorId = ErrorNumber
                                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} " _
                                   , "AddUpdateOrDeleteDatastreams", DS.Tables(0).Rows(0)("ErrorNumber"), DS.Tables(0).Rows(0)("ErrorSeverity"), _
                                  DS.Tables(0).Rows(0)("ErrorState"), DS.Tables(0).Rows(0)("ErrorProcedure"), DS.Tables(0).Rows(0)("ErrorLine"), _
                                  DS.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' A missing row, table or dataset returns False with an error log and
                            ' no exception, leaving ErrorId unchanged.
                            ret = False
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 " _
                                 , "AddUpdateOrDeleteDatastream"))
                        End If
                    Else
                        ret = False
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 " _
                              , "AddUpdateOrDeleteDatastream"))

                    End If
                Else
                    ret = False
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing " _
                          , "AddUpdateOrDeleteDatastreams"))
                End If
            Catch ex As Exception
                ' The exception is logged and rethrown, and the Finally block still disposes the
                ' command.
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL." _
                        , "AddUpdateOrDeleteDatastreams"), ex)
                ret = False
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            ' The return value is set here, after the Finally block has disposed the command.
            AddUpdateOrDeleteThresholdAlert = ret

        End Function


#End Region


    End Class

End Namespace
