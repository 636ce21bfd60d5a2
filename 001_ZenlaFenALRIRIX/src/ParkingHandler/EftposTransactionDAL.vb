' Reads and writes card payment records tied to parking tickets through stored procedures. Each
' method builds its own SqlCommand and hands it to helpers inherited from GenericDALv2, which
' execute it and map rows to EftposTransaction. The three lookups share one retrieval procedure
' and pass a @RetrieveType code that tells it which key to match. The write, tax and
' prepaid-amount methods each call their own procedure. The lookups log failures and return
' Nothing, while the write, tax and prepaid methods log and rethrow, so their callers must handle
' exceptions.
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient
Imports CommonUtilities

Namespace ParkingHandler
    ''' <summary>
    ''' Uses the inherited _PropertyID and _log fields. The lookups and the prepaid query overwrite
    ''' _PropertyID from configuration on each call, so the field holds whatever the last such call
    ''' read.
    ''' </summary>
    Public Class EftposTransactionDAL
        Inherits CommonUtilities.GenericDALv2(Of EftposTransaction)


        ''' <summary>
        ''' Finds the transactions linked to one parking transaction. The connection string is
        ''' passed straight to GetListFromCommand, so an empty string leaves the choice of database
        ''' to that helper.
        ''' </summary>
        Public Function RetrieveEftposTransactionByParkingTransID(ByVal ParkingTransID As Integer, Optional conn_string As String = "") As List(Of EftposTransaction)
            Dim cmd As SqlClient.SqlCommand
            Try
                cmd = New SqlClient.SqlCommand("prk.RetrieveEftpos_transaction")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = ParkingTransID
                ' RetrieveType 1 makes the shared procedure match on @ParkingTransID; 2 and 3 in
                ' the methods below match on transaction number and ticket number.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1

                ' The setting is read on every call and defaults to "1". A value of "3" sends
                ' @PropertyID = 3, while a missing or "1" setting sends no parameter at all,
                ' leaving the procedure's own default. A non-numeric setting makes CInt throw,
                ' which the Catch logs and turns into Nothing.
                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetListFromCommand(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveEftposTransactionByParkingTransID"), ex)
                ' Callers cannot tell a failed lookup from a missing one by exception: any error
                ' comes back as Nothing rather than an empty list.
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the first matching transaction only. If the procedure returns no rows, indexing
        ''' element 0 throws, and the Catch logs it and returns Nothing, so an unknown number also
        ''' yields Nothing.
        ''' </summary>
        Public Function RetrieveEftposTransactionByTransactionNumber(TransactionNumber As String) As EftposTransaction
            Dim cmd As SqlClient.SqlCommand
            Try
                cmd = New SqlClient.SqlCommand("prk.RetrieveEftpos_transaction")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionNumber", SqlDbType.NVarChar)).Value = TransactionNumber
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2

                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' No connection string is passed here, so this lookup always uses whatever default
                ' GetListFromCommand applies.
                Return GetListFromCommand(cmd)(0)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveEftposTransactionByTransactionNumber"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Finds transactions by ticket number. A supplied connection string is attached to the
        ''' command as a new SqlConnection instead of being handed to GetListFromCommand.
        ''' </summary>
        Public Function RetrieveEftposTransactionByTicketNumber(TicketNumber As String, Optional ConnectionString As String = "") As List(Of EftposTransaction)
            Dim cmd As SqlClient.SqlCommand
            Try
                cmd = New SqlClient.SqlCommand("prk.RetrieveEftpos_transaction")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 3


                ' With an empty or Nothing ConnectionString the command keeps no connection, and
                ' execution falls back to the helper's default.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlClient.SqlConnection(ConnectionString)
                End If

                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveEftposTransactionByTicketNumber"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteEftposTransaction(EftposTransaction As EftposTransaction, Action As Integer, AUI As AuthenticatedUserInformation, Optional conn As SqlClient.SqlConnection = Nothing) As Boolean
            Dim cmd As SqlClient.SqlCommand
            Dim DS As DataSet
            Dim iError As Integer
            Try
                cmd = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteEftposTransaction")
                cmd.CommandType = CommandType.StoredProcedure
                ' When a caller passes its own connection, the command runs on it, which lets the
                ' caller share that connection across several calls.
                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If
                If Action = 3 Or Action = 2 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.Int)).Value = EftposTransaction.TransactionID

                ' Action 3 skips all field parameters, so AUI.UserID is read only for actions 1
                ' and 2.
                If Action <> 3 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionType", SqlDbType.NVarChar)).Value = EftposTransaction.TransactionType
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@UserID", SqlDbType.Int)).Value = AUI.UserID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Comment", SqlDbType.NVarChar)).Value = EftposTransaction.Comment
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@CardLast4Numbers", SqlDbType.NVarChar)).Value = EftposTransaction.CardLast4Numbers
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ExpirationDate", SqlDbType.NVarChar)).Value = EftposTransaction.ExpirationDate
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Money)).Value = EftposTransaction.Amount
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Approval", SqlDbType.NVarChar)).Value = EftposTransaction.Approval
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ZipCode", SqlDbType.NVarChar)).Value = EftposTransaction.ZipCode
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Address", SqlDbType.NVarChar)).Value = EftposTransaction.Address
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@StatusCode", SqlDbType.Char)).Value = EftposTransaction.StatusCode
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionDateTime", SqlDbType.DateTime)).Value = EftposTransaction.TransactionDateTime
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.NVarChar)).Value = EftposTransaction.ParkingTransID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@CardToken", SqlDbType.NVarChar)).Value = EftposTransaction.CardToken
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@CustomerName", SqlDbType.NVarChar)).Value = EftposTransaction.CustomerName
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = EftposTransaction.TicketNumber
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionNumber", SqlDbType.NVarChar)).Value = EftposTransaction.TransactionNumber
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@LocationID", SqlDbType.Int)).Value = EftposTransaction.LocationID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TipAmount", SqlDbType.Money)).Value = EftposTransaction.TipAmount
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ReferenceNumber", SqlDbType.NVarChar)).Value = EftposTransaction.ReferenceNumber
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RateID", SqlDbType.NVarChar)).Value = EftposTransaction.RateID
                End If

                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are output parameters. They are read back from this same
                ' command object after GetDataSetFromCommand returns.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' @Username is sent only when present, so an empty name leaves the procedure's own
                ' default in effect.
                If Not String.IsNullOrEmpty(AUI.Username) Then cmd.Parameters.Add(New SqlClient.SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
                DS = GetDataSetFromCommand(cmd)
                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The procedure reports errors as a result row rather than as an
                            ' exception. A DBNull ErrorNumber makes CType throw, which the Catch
                            ' logs and rethrows.
                            iError = CType(DS.Tables(0).Rows(0).Item("ErrorNumber"), Integer)
                            If iError = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CType(cmd.Parameters.Item("@RowCount").Value, Integer) > 0 Then
                                        AddUpdateOrDeleteEftposTransaction = True
                                        ' Only action 1 reads @Identity. For example, an insert
                                        ' that reports @Identity = 57 sets
                                        ' EftposTransaction.TransactionID to 57 on the caller's
                                        ' object.
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                EftposTransaction.TransactionID = CType(cmd.Parameters.Item("@Identity").Value, Integer)
                                            End If
                                        End If
                                    Else
                                        ' ErrorNumber 0 with a row count of 0 means the procedure
                                        ' ran but changed nothing, for example an update or delete
                                        ' of an ID that does not exist. It is logged as a warning
                                        ' and returns False.
                                        AddUpdateOrDeleteEftposTransaction = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If

                            Else
                                AddUpdateOrDeleteEftposTransaction = False
                                _log.Error(
                                    String.Format(
                                        "An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                        "AddUpdateOrDeleteEftposTransaction", CType(DS.Tables(0).Rows(0).Item("ErrorNumber"), String),
                                        CType(DS.Tables(0).Rows(0).Item("ErrorSeverity"), String),
                                        CType(DS.Tables(0).Rows(0).Item("ErrorState"), String),
                                        CType(DS.Tables(0).Rows(0).Item("ErrorProcedure"), String),
                                        CType(DS.Tables(0).Rows(0).Item("ErrorLine"), String),
                                        CType(DS.Tables(0).Rows(0).Item("ErrorMessage"), String)))
                            End If
                        Else
                            AddUpdateOrDeleteEftposTransaction = False
                            _log.Error(
                                String.Format(
                                    "An error ocurred on method {0}, EftposTransactionDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                    "AddUpdateOrDeleteEftposTransaction"))

                        End If
                    Else
                        AddUpdateOrDeleteEftposTransaction = False
                        _log.Error(
                            String.Format(
                                "An error ocurred on method {0}, EftposTransactionDAL. DS.Tables = 0, expecting > 0 ",
                                "AddUpdateOrDeleteEftposTransaction"))
                    End If
                Else
                    AddUpdateOrDeleteEftposTransaction = False
                    _log.Error(
                        String.Format(
                            "An error ocurred on method {0}, EftposTransactionDAL. DS variable is nothing",
                            "AddUpdateOrDeleteEftposTransaction"))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, EftposTransactionDAL.", "AddUpdateOrDeleteEftposTransaction"), ex)
                AddUpdateOrDeleteEftposTransaction = False
                ' Unlike the lookups, this method rethrows after logging, so callers see the
                ' exception rather than a False result. The Finally block still disposes the
                ' command and the DataSet.
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sends each tax line in its own procedure call, reusing one command whose parameters are
        ''' cleared between iterations. An empty list makes no calls and returns True.
        ''' </summary>
        Public Function UpdateEftposTaxes(lTransactionID As Long, Taxes As List(Of TicketTaxesInformation)) As Boolean
            Dim cmd As SqlClient.SqlCommand
            Dim bError As Boolean = False
            Try
                cmd = New SqlClient.SqlCommand("prk.UpdateEftposTaxAmount")
                cmd.CommandType = CommandType.StoredProcedure
                For i As Integer = 0 To Taxes.Count - 1
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = lTransactionID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes(i).TaxID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes(i).Amount
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes(i).ApplyOrder
                    ' Each call must return "1" to count as success. A different value marks
                    ' failure but the loop carries on, so the later taxes are still sent.
                    If GetValueFromCommand(cmd) <> "1" Then bError = True
                Next
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, EftposTransactionDAL.", "UpdateEftposTaxes"), ex)
                ' An exception stops the loop at the failing tax and propagates to the caller
                ' after logging.
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try

            ' True only if every tax call returned "1"; a single mismatch makes the whole method
            ' return False.
            Return bError = False
        End Function

        ''' <summary>
        ''' Returns the prepaid card amount for a ticket as of PaidDateTime. A non-empty
        ''' ConnectionString takes precedence, and Conn is used only when the string is empty.
        ''' </summary>
        Public Function GetPrepaidEftposAmount(TicketNumber As String, PaidDateTime As Date, Optional ConnectionString As String = "", Optional Conn As SqlConnection = Nothing) As Decimal
            Dim sError As String
            Dim dTotalAmount As Decimal = 0D
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("prk.GetPrepaidEftposAmount")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))
                ' The date is sent as invariant text on a 24-hour clock with seconds, so a 2:05 PM
                ' payment becomes "14:05:00" whatever the server culture.
                cmd.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.NVarChar)).Value = PaidDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID


                If Not String.IsNullOrEmpty(ConnectionString) Then
                    sError = GetValueFromCommand(cmd, ConnectionString)
                Else
                    If Conn IsNot Nothing Then
                        cmd.Connection = Conn
                    End If
                    sError = GetValueFromCommand(cmd)
                End If

                ' In VB a Nothing string compares equal to String.Empty, so both Nothing and ""
                ' give 0. Any other text goes through Convert.ToDecimal with the current culture,
                ' so "12.50" yields 12.50 under a culture that uses a dot as decimal separator.
                If sError <> String.Empty Then
                    dTotalAmount = Convert.ToDecimal(sError)
                Else
                    dTotalAmount = 0D
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "GetPrepaidEftposAmount"), ex)
                ' Conversion and database errors are logged and rethrown, not turned into a zero
                ' amount.
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            Return dTotalAmount

        End Function
    End Class
End Namespace
