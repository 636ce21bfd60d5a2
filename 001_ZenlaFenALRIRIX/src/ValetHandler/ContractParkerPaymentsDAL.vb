' Reads, writes and checks contract parker payment and parker records by running stored
' procedures, which the base class GetDataSetFromCommand executes. RetrieveContractParkerPayments
' turns the first result row into a payment object. AddUpdateOrDeleteContractParkerPayments builds
' its command on its own connection and transaction, then reads an ErrorNumber result row and the
' @RowCount output to decide between commit and rollback, and writes the new identity back on an
' add. ExistsContractParkers looks up parkers by whichever identifying fields are supplied and
' reports whether some other parker already matches. Failures are logged and become Nothing or
' False instead of propagating.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler

    ''' <summary>
    ''' Typed on ContractParker, but each method here builds its own SqlCommand and maps results
    ''' itself, using the base GetDataSetFromCommand and _log.
    ''' </summary>
    Public Class ContractParkerPaymentsDAL
        Inherits CommonUtilities.GenericDALv2(Of BRAMEVEX_Objects.ContractParker)
        ''' <summary>
        ''' Returns the first payment row for the given parker. It returns Nothing when the dataset
        ''' is missing, has no tables or has no rows, and also on any exception, which is logged and
        ''' not rethrown.
        ''' </summary>
        Public Function RetrieveContractParkerPayments(ByVal ContractParkerID As Long) As BRAMEVEX_Objects.ContractParkerPayments
            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet
            Dim cutElement As ContractParkerPayments
            Try
                cmd = New SqlClient.SqlCommand("val.RetrieveContractParkersPayments")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' BigInt matches the Long argument, so the ID is bound without narrowing.
                cmd.Parameters.Add("@ContractParkerID", SqlDbType.BigInt).Value = ContractParkerID
                ds = MyBase.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' ConvertToList maps the whole table and only element 0 is kept, so
                            ' any further rows the procedure returns are ignored.
                            cutElement = CommonUtilities.ConnectionHelper.ConvertToList(Of ContractParkerPayments)(ds.Tables(0))(0)
                        Else
                            cutElement = Nothing
                        End If
                    Else
                        cutElement = Nothing
                    End If
                Else
                    cutElement = Nothing
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveContractParkerPayments"), ex)
                cutElement = Nothing
            Finally
                ' Finally runs on every path, including the Catch. cmd or ds is still Nothing here
                ' if the failure came before it was assigned, which is why each is checked.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return cutElement
        End Function

        Public Function AddUpdateOrDeleteContractParkerPayments(ByVal ContractParkerPayments As ContractParkerPayments, ByVal Action As CommonUtilities.Enums.Actions, ByVal UserName As String, ByRef ErrorID As Integer) As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet
            Dim conn As New SqlClient.SqlConnection
            Dim tran As SqlClient.SqlTransaction
            Dim currentUser As New BRAMEVEX_Objects.AuthenticatedUserInformation                                             ' Added to hold current user info for audit and validation
            Dim errorNumber As Integer
            Try
                ' The connection is opened and the transaction begun before the command is
                ' created, so the command can be bound to both. Every later path either commits or
                ' attempts a rollback.
                conn = CommonUtilities.ConnectionHelper.GetConnection(CommonUtilities.ConnectionHelper.DefaultConnectionString)
                conn.Open()
                tran = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                cmd = New SqlClient.SqlCommand("val.AddUpdateOrDeleteContractParkersPayments", conn, tran)
                With cmd.Parameters
                    .Add(New SqlClient.SqlParameter("@ContractParkerPaymentID", SqlDbType.BigInt)).Value = CommonUtilities.DBHelper.CheckSqlBigInt(ContractParkerPayments.ContractParkerPaymentID)
                    .Add(New SqlClient.SqlParameter("@ContractParkerID", SqlDbType.BigInt)).Value = ContractParkerPayments.ContractParkerID
                    .Add(New SqlClient.SqlParameter("@PaidDateTime", SqlDbType.DateTime)).Value = CommonUtilities.DBHelper.CheckSqlDateTime(ContractParkerPayments.PaidDateTime)
                    .Add(New SqlClient.SqlParameter("@NewValidThroughDate", SqlDbType.DateTime)).Value = CommonUtilities.DBHelper.CheckSqlDateTime(ContractParkerPayments.NewValidThroughDate)
                    .Add(New SqlClient.SqlParameter("@CashTransactionID", SqlDbType.Int)).Value = CommonUtilities.DBHelper.CheckSqlBigInt(ContractParkerPayments.CashTransactionID)
                    .Add(New SqlClient.SqlParameter("@CreditTransactionID", SqlDbType.Int)).Value = CommonUtilities.DBHelper.CheckSqlBigInt(ContractParkerPayments.CreditTransactionID)
                    .Add(New SqlClient.SqlParameter("@SubTotal", SqlDbType.Money)).Value = ContractParkerPayments.SubTotal
                    .Add(New SqlClient.SqlParameter("@Taxes", SqlDbType.Money)).Value = ContractParkerPayments.Taxes
                    .Add(New SqlClient.SqlParameter("@Comments", SqlDbType.NVarChar, 500)).Value = CommonUtilities.DBHelper.CheckSqlString(ContractParkerPayments.Comments)
                    ' The Actions enum goes over as its integer value, and the procedure branches
                    ' on that number.
                    .Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                    ' @RowCount and @Identity have no input value. They are read back from
                    ' cmd.Parameters only after the procedure has run.
                    .Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                    .Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                    .Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                End With
                cmd.CommandType = CommandType.StoredProcedure
                ds = MyBase.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The first row's ErrorNumber column carries the procedure's outcome,
                            ' with 0 meaning success. A DBNull here makes CInt throw, which lands
                            ' in the outer Catch and gives False.
                            errorNumber = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                            If errorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' A zero count means the call raised no error but changed
                                    ' nothing. For example, a delete of a payment ID that does not
                                    ' exist rolls back, returns False and logs a warning.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        ' The result is set before the commit. If Commit throws,
                                        ' the rethrow reaches the outer Catch, which resets the
                                        ' result to False and attempts a rollback.
                                        AddUpdateOrDeleteContractParkerPayments = True
                                        Try
                                            tran.Commit()
                                        Catch ext As Exception
                                            Throw
                                        End Try
                                        ' Only adds copy @Identity into the caller's object. CInt
                                        ' narrows the output value to Integer.
                                        If Action = CommonUtilities.Enums.Actions.Add Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                _log.Info("Success - ContractParker activated.")
                                                ContractParkerPayments.ContractParkerPaymentID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        ' A failed rollback is swallowed so that the False outcome
                                        ' and the warning below still happen.
                                        Try
                                            tran.Rollback()
                                        Catch ext As Exception
                                        End Try
                                        AddUpdateOrDeleteContractParkerPayments = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddUpdateOrDeleteContractParkerPayments = False
                                Try
                                    tran.Rollback()
                                Catch ext As Exception
                                End Try

                                _log.Info("Registration ContractParker Falied")
                                ' Error 100 goes back to the caller through ErrorID without an
                                ' error log. Any other number is logged with the procedure's
                                ' severity, state, procedure, line and message columns, and
                                ' ErrorID stays untouched.
                                If errorNumber = 100 Then
                                    ErrorID = errorNumber
                                    Return False
                                Else
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, ContractParkerPaymentsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteContractParkerPayments", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                                    End If
                                    Return False
                                End If
                            End If
                        Else
                            ' A result table with no rows gives no ErrorNumber to judge by, so the
                            ' work is rolled back and treated as a failure.
                            Try
                                tran.Rollback()
                            Catch ext As Exception
                            End Try
                            AddUpdateOrDeleteContractParkerPayments = False
                            _log.Error(String.Format("An error ocurred on method {0}, ContractParkerPaymentsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteContractParkerPayments"))
                        End If
                    Else
                        ' A dataset with no tables is handled like an empty table: rollback, False
                        ' and an error log.
                        Try
                            tran.Rollback()
                        Catch ext As Exception
                        End Try
                        AddUpdateOrDeleteContractParkerPayments = False
                        _log.Error(String.Format("An error ocurred on method {0}, ContractParkerPaymentsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteContractParkerPayments"))
                    End If
                Else
                    ' When the base call returns no dataset at all, the outcome is unknown, so it
                    ' is rolled back too.
                    Try
                        tran.Rollback()
                    Catch ext As Exception
                    End Try
                    AddUpdateOrDeleteContractParkerPayments = False
                    _log.Error(String.Format("An error ocurred on method {0}, ContractParkerPaymentsDAL. DS variable is nothing", "AddUpdateOrDeleteContractParkerPayments"))
                End If
            Catch ex As Exception
                ' This catches connection and parameter failures as well as a rethrown commit
                ' failure. All of them are logged with the exception and end as False.
                _log.Error(String.Format("An error ocurred on method {0}, ContractParkerPaymentsDAL.", "AddUpdateOrDeleteContractParkerPayments"), ex)
                Try
                    ' tran is still Nothing if the failure happened before BeginTransaction, for
                    ' example in conn.Open. Rollback then throws, and the empty inner Catch
                    ' absorbs that.
                    tran.Rollback()
                Catch ext As Exception
                End Try
                AddUpdateOrDeleteContractParkerPayments = False
            Finally
                ' Finally also runs after the Return False statements above, so the command,
                ' transaction, connection and dataset are released on those paths too.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If Not tran Is Nothing Then
                    tran.Dispose()
                End If
                tran = Nothing
                If Not conn Is Nothing Then
                    conn.Close()
                    conn.Dispose()
                End If
                currentUser = Nothing
                If Not conn Is Nothing Then
                    If conn.State = ConnectionState.Open Then
                    Else
                        conn.Close()
                    End If
                End If
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns True when the lookup finds a parker other than ContractParkerID that matches the
        ''' given criteria. It returns False when nothing matches, when the only match is that same
        ''' parker, or on any error. For example, editing parker 42 whose license matches only
        ''' itself gives one row with ID 42, so the result is False. Two or more rows always give
        ''' True, whatever their IDs.
        ''' </summary>
        Public Function ExistsContractParkers(ByVal ContractParkerID As Integer, ByVal VIPNumber As String, ByVal TicketNumber As String, ByVal VehicleID As Integer, ByVal License As String, ByVal StateAbbrev As String) As Boolean
            Dim ds As DataSet
            Dim cmd As SqlClient.SqlCommand
            ExistsContractParkers = False
            Try
                cmd = New SqlClient.SqlCommand("[val].[RetrieveContractParkers]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                ' Empty strings and a VehicleID of 0 or less are left out entirely, so the
                ' procedure uses its own defaults for them and does not filter on blank values.
                If Not String.IsNullOrEmpty(VIPNumber) Then cmd.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
                If Not String.IsNullOrEmpty(TicketNumber) Then cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
                If Not String.IsNullOrEmpty(License) Then cmd.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
                If Not String.IsNullOrEmpty(StateAbbrev) Then cmd.Parameters.Add("@StateAbbrev", SqlDbType.NVarChar).Value = StateAbbrev
                If VehicleID > 0 Then cmd.Parameters.Add("@VehicleID", SqlDbType.BigInt).Value = VehicleID
                ' IsActive is sent as an explicit SQL NULL. The paging and validation flags are
                ' fixed for every call.
                cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = DBNull.Value
                cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = 1
                cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = 0
                cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
                cmd.Parameters.Add("@ForValidation", SqlDbType.Bit).Value = 1
                cmd.Parameters.Add(New SqlClient.SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' Multisite integration
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                ' PropertyID comes from configuration with a default of "1". It is sent only when
                ' it is above 1, so single-site setups never pass the parameter.
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                ds = MyBase.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count = 0 Then
                            Return False
                        ElseIf ds.Tables(0).Rows.Count = 1 Then
                            ' The match is a string comparison of the row's ContractParkerID
                            ' against the argument's text, so 42 matches "42" exactly.
                            If ds.Tables(0).Rows(0).Item("ContractParkerID").ToString.Equals(ContractParkerID.ToString) Then
                                Return False
                            Else
                                Return True
                            End If
                        Else
                            Return True
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                ' The error is logged under the procedure's name, not this method's name.
                ' Returning False means a lookup failure reads to the caller as "no duplicate
                ' found".
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveContractParkers"), ex)
                Return False
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                ' Because Finally also runs after the early Return statements, a full garbage
                ' collection is forced on every call.
                GC.Collect()
            End Try
        End Function

    End Class
End Namespace
