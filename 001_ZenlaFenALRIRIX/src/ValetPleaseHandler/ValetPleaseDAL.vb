' Stores and reads valet request schedules and blackout periods through stored procedures in the
' vp schema, building on a generic data-access base class typed to Request. The two insert methods
' share one result contract. The procedure returns a status row whose ErrorNumber column decides
' success, and an @RowCount output parameter must be positive for True. SQL error detail goes to
' the log, while callers get a generic message and -1. The two retrieval methods pass their
' commands to a base helper that maps rows to lists, and return Nothing on any exception. The
' schedule methods reload the inherited _PropertyID from configuration before each call.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Namespace ValetPleaseHandler
    Public Class ValetPleaseDAL
        Inherits GenericDALv2(Of Request)
#Region "Insert Schedule"
        Public Function InsertRequestSchedule(ByVal TicketNumber As String, ByVal Sunday As String, ByVal Monday As String, ByVal Tuesday As String, ByVal Wednesday As String, ByVal Thursday As String, ByVal Friday As String, ByVal Saturday As String, ByVal Title As String, ByVal Description As String, Optional ByRef errorNumber As Integer = Nothing, Optional ByRef errorMessage As String = "") As Boolean
            Dim _sqlComm As SqlCommand = Nothing
            Dim _ds As DataSet = Nothing
            Try
                _sqlComm = New SqlCommand("vp.InsertRequestSchedule")
                ' The ticket is always sent, in a parameter sized to 13 characters.
                _sqlComm.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar, 13)).Value = TicketNumber
                ' Empty day strings are left out instead of being sent as empty text, so the
                ' procedure receives no argument for that day. A Nothing string throws at Equals,
                ' and the Catch block logs and rethrows it; the same applies to Title and
                ' Description.
                If Not Sunday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Sunday", SqlDbType.NVarChar)).Value = Sunday
                If Not Monday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Monday", SqlDbType.NVarChar)).Value = Monday
                If Not Tuesday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Tuesday", SqlDbType.NVarChar)).Value = Tuesday
                If Not Wednesday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Wednesday", SqlDbType.NVarChar)).Value = Wednesday
                If Not Thursday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Thursday", SqlDbType.NVarChar)).Value = Thursday
                If Not Friday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Friday", SqlDbType.NVarChar)).Value = Friday
                If Not Saturday.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Saturday", SqlDbType.NVarChar)).Value = Saturday
                If Not Title.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Title", SqlDbType.NVarChar)).Value = Title
                If Not Description.Equals(String.Empty) Then _sqlComm.Parameters.Add(New SqlParameter("@Description", SqlDbType.NVarChar)).Value = Description
                ' Read only after the dataset has been filled; it carries the row count the
                ' procedure reports.
                _sqlComm.Parameters.Add(New SqlParameter("@RowCount", System.Data.SqlDbType.Int)).Direction = ParameterDirection.Output
                _sqlComm.CommandType = CommandType.StoredProcedure
                ' Reloaded into the inherited field on every call and sent only when above 1. For
                ' example, a configured "3" adds @PropertyID = 3, while the default "1" leaves the
                ' parameter out.
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1") 'This value must not change. it is the Default property for the access control initial version
                If _PropertyID > 1 Then
                    _sqlComm.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID
                End If
                _ds = GetDataSetFromCommand(_sqlComm)
                If _ds IsNot Nothing Then
                    If _ds.Tables.Count > 0 Then
                        If _ds.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table is taken as the status row, and its
                            ' ErrorNumber decides which branch runs.
                            errorNumber = _ds.Tables(0).Rows(0).Item("ErrorNumber")
                            If errorNumber = 0 Then
                                ' @RowCount is always added above, so this check passes. If it
                                ' ever failed, control would pass the End If and the function
                                ' would return the default False.
                                If _sqlComm.Parameters.Contains("@RowCount") Then
                                    ' Example: ErrorNumber 0 with @RowCount 1 returns True.
                                    ' ErrorNumber 0 with @RowCount 0 logs a warning and returns
                                    ' False, leaving errorNumber at 0.
                                    If CInt(_sqlComm.Parameters("@RowCount").Value) > 0 Then
                                        Return True
                                    Else
                                        Dim _msg As String = "Warning: Operation executed without error, but Row Count equals 0."
                                        _log.Warn(_msg)
                                        Return False
                                    End If
                                End If
                            Else
                                ' The full SQL error detail from the status row goes only to the
                                ' log. The caller sees the generic text and errorNumber -1, so
                                ' diagnosing a failure needs the log.
                                Dim _msg As String = String.Format("An error ocurred on method {0}, ValetPleaseDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "InsertRequestSchedule", _ds.Tables(0).Rows(0).Item("ErrorNumber"), _ds.Tables(0).Rows(0).Item("ErrorSeverity"), _ds.Tables(0).Rows(0).Item("ErrorState"), _ds.Tables(0).Rows(0).Item("ErrorProcedure"), _ds.Tables(0).Rows(0).Item("ErrorLine"), _ds.Tables(0).Rows(0).Item("ErrorMessage"))
                                _log.Error(_msg)
                                errorMessage = "An error ocurred trying to perform the operation."
                                errorNumber = -1
                                Return False
                            End If
                        Else
                            ' No rows, no tables or a Nothing dataset each log and return False
                            ' without touching errorNumber or errorMessage, so the caller's own
                            ' values remain.
                            _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "InsertRequestSchedule"))
                            Return False
                        End If
                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL. DS.Tables = 0, expecting > 0 ", "InsertRequestSchedule"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL. DS variable is nothing", "InsertRequestSchedule"))
                    Return False
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL.", "InsertRequestSchedule"), ex)
                ' Rethrow keeps the original stack trace, and the Finally block below still
                ' disposes the command and the dataset.
                Throw
            Finally
                If _sqlComm IsNot Nothing Then _sqlComm.Dispose()
                _sqlComm = Nothing
                If _ds IsNot Nothing Then
                    _ds.Dispose()
                    _ds = Nothing
                End If
            End Try
        End Function


        Public Function InsertBlackOut(ByVal BlackOutStartDateTime As Date, ByVal BlackOutEndDateTime As Date, ByVal FeedbackMsg As String, Optional ByRef errorNumber As Integer = Nothing, Optional ByRef errorMessage As String = "") As Boolean
            Dim _sqlComm As SqlCommand = Nothing
            Dim _ds As DataSet = Nothing
            Try
                _sqlComm = New SqlCommand("vp.InsertBlackout")
                _sqlComm.Parameters.Add(New SqlParameter("@BlackOutStartDateTime", SqlDbType.DateTime)).Value = BlackOutStartDateTime
                _sqlComm.Parameters.Add(New SqlParameter("@BlackOutEndDateTime", SqlDbType.DateTime)).Value = BlackOutEndDateTime
                _sqlComm.Parameters.Add(New SqlParameter("@FeedbackMsg", SqlDbType.NVarChar)).Value = FeedbackMsg
                _sqlComm.Parameters.Add(New SqlParameter("@RowCount", System.Data.SqlDbType.Int)).Direction = ParameterDirection.Output
                _sqlComm.CommandType = CommandType.StoredProcedure

                _ds = GetDataSetFromCommand(_sqlComm)
                If _ds IsNot Nothing Then
                    If _ds.Tables.Count > 0 Then
                        If _ds.Tables(0).Rows.Count > 0 Then
                            errorNumber = _ds.Tables(0).Rows(0).Item("ErrorNumber")
                            If errorNumber = 0 Then
                                If _sqlComm.Parameters.Contains("@RowCount") Then
                                    If CInt(_sqlComm.Parameters("@RowCount").Value) > 0 Then
                                        Return True
                                    Else
                                        Dim _msg As String = "Warning: Operation executed without error, but Row Count equals 0."
                                        _log.Warn(_msg)
                                        Return False
                                    End If
                                End If
                            Else
                                Dim _msg As String = String.Format("An error ocurred on method {0}, ValetPleaseDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "InsertBlackOut", _ds.Tables(0).Rows(0).Item("ErrorNumber"), _ds.Tables(0).Rows(0).Item("ErrorSeverity"), _ds.Tables(0).Rows(0).Item("ErrorState"), _ds.Tables(0).Rows(0).Item("ErrorProcedure"), _ds.Tables(0).Rows(0).Item("ErrorLine"), _ds.Tables(0).Rows(0).Item("ErrorMessage"))
                                _log.Error(_msg)
                                errorMessage = "An error ocurred trying to perform the operation."
                                errorNumber = -1
                                Return False
                            End If
                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "InsertBlackOut"))
                            Return False
                        End If
                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL. DS.Tables = 0, expecting > 0 ", "InsertBlackOut"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL. DS variable is nothing", "InsertBlackOut"))
                    Return False
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseDAL.", "InsertBlackOut"), ex)
                Throw
            Finally
                If _sqlComm IsNot Nothing Then _sqlComm.Dispose()
                _sqlComm = Nothing
                If _ds IsNot Nothing Then
                    _ds.Dispose()
                    _ds = Nothing
                End If
            End Try
        End Function

#End Region

#Region "Request Schedules"
        ''' <summary>
        ''' Unlike the inserts, a failure here is logged and swallowed, so callers must check for
        ''' Nothing before using the list.
        ''' </summary>
        Public Function RetrieveBlackOuts() As List(Of BlackOut)
            Dim _sqlComm As SqlCommand = Nothing
            Try
                _sqlComm = New SqlCommand("vp.RetrieveBlackOuts") With {.CommandType = CommandType.StoredProcedure}
                _sqlComm.Parameters.Clear()
                Return GetListFromCommand(Of BlackOut)(_sqlComm)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseHandler.", "RetrieveBlackOuts"), ex)
                Return Nothing
            Finally
                If _sqlComm IsNot Nothing Then _sqlComm.Dispose()
                _sqlComm = Nothing
            End Try
        End Function

        Public Function RetrieveScheduledRequests(Optional TicketNumber As String = "") As List(Of ScheduledRequest)
            Dim _sqlComm As SqlCommand = Nothing
            Try
                _sqlComm = New SqlCommand("vp.RetrieveRequestSchedules") With {.CommandType = CommandType.StoredProcedure}
                _sqlComm.Parameters.Clear()

                ' Uses the same property rule as the inserts: the parameter is sent only for a
                ' configured value above 1.
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1") 'This value must not change. it is the Default property for the access control initial version
                If _PropertyID > 1 Then
                    _sqlComm.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID
                End If
                If Not TicketNumber = "" Then
                    _sqlComm.Parameters.Add(New SqlParameter("@TicketNumber", System.Data.SqlDbType.NVarChar)).Value = TicketNumber
                End If

                Return GetListFromCommand(Of ScheduledRequest)(_sqlComm)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetPleaseHandler.", "RetrieveScheduledRequests"), ex)
                Return Nothing
            Finally
                If _sqlComm IsNot Nothing Then _sqlComm.Dispose()
                _sqlComm = Nothing
            End Try
        End Function

#End Region

    End Class
End Namespace
