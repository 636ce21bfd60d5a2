' Reads and writes tax definitions and per-ticket tax records by running SQL Server stored
' procedures. Each method builds a stored-procedure SqlCommand and fills its parameters. It then
' passes the command to helpers inherited from GenericDALv2 (GetListFromCommand,
' GetDataSetFromCommand, GetValueFromCommand), which run it and map the results, and disposes the
' command in Finally. Connections come in three ways: a SqlConnection, a connection string, or
' both, and where both are accepted a non-empty string wins. The tax-definition methods read
' PropertyID from configuration on each call into the inherited _PropertyID field. Failures are
' handled in different ways: the definition and ticket-update methods log and rethrow, the lookup
' methods log and return Nothing, and the bracket lookup returns zero.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
    ''' <summary>
    ''' Because the base is typed with Tax, RetreiveTaxes can call the inherited GetListFromCommand
    ''' without a type argument and return List(Of Tax); the ticket-level methods pass
    ''' TicketTaxesInformation explicitly.
    ''' </summary>
    Public Class TaxesDAL
        Inherits GenericDALv2(Of Tax)

        Public Function RetreiveTaxes(Optional TaxID As Integer = -1, Optional conn As SqlConnection = Nothing) As List(Of Tax)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                'first create a command object identifying the stored procedure
                cmd = New SqlClient.SqlCommand("prk.RetrieveTaxes")
                cmd.CommandType = CommandType.StoredProcedure

                ' Check if a specific TaxID was requested or not
                If TaxID <> -1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@TaxID", SqlDbType.Int)).Value = TaxID

                ' The property comes from configuration, defaulting to "1", and is re-read on
                ' every call. CInt throws on a non-numeric setting, and the Catch logs and
                ' rethrows that error.
                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                ' Only values above 1 are sent. For example, a setting of "3" sends @PropertyID =
                ' 3, while "1", "0" or a negative value sends nothing and leaves the procedure's
                ' default in effect.
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                'if a connection object was received, then add it to the command object
                If (conn IsNot Nothing) Then cmd.Connection = conn

                ' Returning from inside Try still runs Finally, so the command is disposed only
                ' after the helper has produced the list.
                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetreiveTaxes"), ex)
                RetreiveTaxes = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteTax(ByRef Tax As Tax, ByVal Action As Integer, UserName As String) As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Dim iErrNumber As Integer
            Try
                'first create a command object identifying the stored procedure
                cmd = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteTaxes")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlParameter("@TaxID", SqlDbType.Int)).Value = Tax.TaxID

                ' With Action 3 the descriptive fields and PropertyID are left out entirely, so
                ' only @TaxID identifies the row.
                If Action <> 3 Then
                    ' A null or empty description is omitted rather than sent as an empty string,
                    ' leaving the procedure's default for that parameter.
                    If Not String.IsNullOrEmpty(Tax.TaxDesc) Then cmd.Parameters.Add(New SqlParameter("@TaxDesc", SqlDbType.NVarChar)).Value = Tax.TaxDesc
                    ' A rate of 0 or Decimal.MinValue is treated as "not supplied" and omitted. A
                    ' rate of exactly zero therefore never reaches the procedure through this
                    ' method. Both sides of And are evaluated, which has no effect here because
                    ' neither side can throw.
                    If Tax.TaxRate <> 0 And Not Tax.TaxRate.Equals(Decimal.MinValue) Then cmd.Parameters.Add(New SqlParameter("@TaxRate", SqlDbType.Decimal)).Value = Tax.TaxRate
                    cmd.Parameters.Add(New SqlParameter("@IsPercentage", SqlDbType.Bit)).Value = Tax.IsPercentage
                    cmd.Parameters.Add(New SqlParameter("@TaxAppliedAfterDiscount", SqlDbType.Bit)).Value = Tax.TaxAppliedAfterDiscount
                    cmd.Parameters.Add(New SqlParameter("@TaxIncludedInFee", SqlDbType.Bit)).Value = Tax.TaxIncludedInFee
                    cmd.Parameters.Add(New SqlParameter("@TaxIncludedInServiceFees", SqlDbType.Bit)).Value = Tax.TaxIncludedInServiceFees
                    cmd.Parameters.Add(New SqlParameter("@ApplyTaxOnlyWithPaymentMethod", SqlDbType.Bit)).Value = Tax.ApplyTaxOnlyWithPaymentMethod
                    ' This is sent on every non-delete call, even when
                    ' ApplyTaxOnlyWithPaymentMethod is False, so the procedure receives both flags
                    ' together.
                    cmd.Parameters.Add(New SqlParameter("@ApplyTaxPaymentMethodID", SqlDbType.Int)).Value = Tax.ApplyTaxPaymentMethodID
                    cmd.Parameters.Add(New SqlParameter("@IncludeOtherTaxesInTaxCalculation", SqlDbType.Bit)).Value = Tax.IncludeOtherTaxesInTaxCalculation
                    cmd.Parameters.Add(New SqlParameter("@TaxPerDay", SqlDbType.Bit)).Value = Tax.TaxPerDay
                    cmd.Parameters.Add(New SqlParameter("@ApplyTaxWhenFree", SqlDbType.Bit)).Value = Tax.ApplyTaxWhenFree

                    ' This follows the same PropertyID rule as RetreiveTaxes: only values above 1
                    ' are sent, and the config is re-read on each call.
                    _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                    If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are output parameters. Their values are read only after
                ' GetDataSetFromCommand has executed the command.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                'get a datacontainer object with the appropriate data.
                DS = GetDataSetFromCommand(cmd)
                ' The procedure is expected to return a result set whose first row carries
                ' ErrorNumber and the related Error* columns. Each missing level (no DataSet, no
                ' table, no row) logs its own message and returns False instead of throwing.
                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            'we want the error number to decide whether to return true/false
                            iErrNumber = CType(DS.Tables(0).Rows(0)("ErrorNumber"), Integer)
                            'ErrorNumber 0 = successful operation
                            If iErrNumber = 0 Then
                                ' This check always passes because the parameter was added above.
                                ' If the output came back as DBNull, CType would throw, and the
                                ' Catch would log and rethrow.
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CType(cmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                        AddUpdateOrDeleteTax = True
                                        ' Only an insert copies the identity back. For any other
                                        ' action, Tax.TaxID keeps the value the caller passed in.
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                Tax.TaxID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        'This should have never happened, since an ErrorNumber = 0 guarantees an effected row
                                        AddUpdateOrDeleteTax = False
                                        ' ErrorNumber 0 with zero affected rows is reported as a
                                        ' warning, and the method still returns False.
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddUpdateOrDeleteTax = False
                                ' A non-zero ErrorNumber causes the whole error row to be logged,
                                ' and the method returns False rather than raising an exception.
                                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteTax", CStr(DS.Tables(0).Rows(0)("ErrorNumber")), CStr(DS.Tables(0).Rows(0)("ErrorSeverity")), CStr(DS.Tables(0).Rows(0)("ErrorState")), CStr(DS.Tables(0).Rows(0)("ErrorProcedure")), CStr(DS.Tables(0).Rows(0)("ErrorLine")), CStr(DS.Tables(0).Rows(0)("ErrorMessage"))))
                            End If
                        Else
                            AddUpdateOrDeleteTax = False
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteTax"))
                        End If
                    Else
                        AddUpdateOrDeleteTax = False
                        _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteTax"))
                    End If
                Else
                    AddUpdateOrDeleteTax = False
                    _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. DS variable is nothing", "AddUpdateOrDeleteTax"))
                End If
            Catch ex As Exception
                ' The caller receives the exception, not False, because Throw follows the
                ' assignment.
                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL.", "AddUpdateOrDeleteTax"), ex)
                AddUpdateOrDeleteTax = False
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing

                ' The DataSet is disposed only after ErrorNumber has been read from it and the
                ' output parameters have been examined.
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Calls val.UpdateTicketTaxAmount once per entry and returns True only if every call
        ''' yields "1". For example, results of "1", "0", "1" set the flag on the second call, so
        ''' the method returns False, yet the third call still runs. An empty list runs no calls and
        ''' returns True. Each call is separate, and no transaction is opened here, so earlier
        ''' updates remain when a later one fails. A null list throws, and the error is logged and
        ''' rethrown.
        ''' </summary>
        Public Function UpdateTicketTaxes(lParkingTransID As Long, Taxes As List(Of TicketTaxesInformation), Optional conn_string As String = "") As Boolean
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim Updated As Boolean = False
            Dim RetVal As String = ""

            Try
                'create command object identifying the stored procedure
                cmd = New SqlClient.SqlCommand("val.UpdateTicketTaxAmount")
                cmd.CommandType = CommandType.StoredProcedure

                For i As Integer = 0 To Taxes.Count - 1
                    ' The same command is reused for every entry, so the parameters must be
                    ' cleared first. Otherwise the same names would be added again on each pass.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = lParkingTransID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes(i).TaxID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes(i).Amount
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes(i).ApplyOrder

                    ' conn_string is passed through even when it is empty, so how the connection
                    ' is chosen is left entirely to the inherited helper.
                    RetVal = GetValueFromCommand(cmd, conn_string)
                    If RetVal <> "1" Then
                        Updated = True
                    End If
                Next

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL.", "UpdateTicketTaxes"), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            ' The flag records a failure, so it is inverted to report success.
            Return Not Updated
        End Function

        ''' <summary>
        ''' When no connection is passed, a new SqlConnection is built from conn_string and attached
        ''' to the command. Any exception, including a bad connection string, is logged, and the
        ''' method returns Nothing, so Nothing means failure while an empty list means no taxes were
        ''' found.
        ''' </summary>
        Public Function RetrieveTicketTaxes(ParkingTransID As Long, Optional conn_string As String = "", Optional conn As SqlConnection = Nothing) As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("val.RetrieveTicketTaxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID
                If conn Is Nothing Then conn = New SqlClient.SqlConnection(conn_string)
                cmd.Connection = conn
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveTicketTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs the same procedure as RetrieveTicketTaxes, but never builds a connection. Without
        ''' conn, the command has no connection and the inherited helper decides which one to use.
        ''' Failure returns Nothing.
        ''' </summary>
        Public Function RetrieveTicketTaxesUsingConn(ParkingTransID As Long, Optional conn As SqlConnection = Nothing) As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("val.RetrieveTicketTaxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID
                If conn IsNot Nothing Then cmd.Connection = conn
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveTicketTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' A non-empty conn_string takes priority and is handed to the helper. Otherwise the
        ''' optional conn is attached, or the helper's default is used. Errors are logged, and the
        ''' method returns Nothing.
        ''' </summary>
        Public Function RetrievePrepaidTaxes(TicketNumber As String, PaidDateTime As DateTime, Optional conn_string As String = "", Optional conn As SqlConnection = Nothing) As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrievePrepaidTaxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' The parameter is declared with size 13, which caps how many characters of
                ' TicketNumber are sent.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar, 13)).Value = TicketNumber
                cmd.Parameters.Add(New SqlClient.SqlParameter("@PaidDateTime", SqlDbType.DateTime)).Value = PaidDateTime
                If (Not String.IsNullOrEmpty(conn_string)) Then
                    Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
                Else
                    If Not conn Is Nothing Then cmd.Connection = conn
                    Return GetListFromCommand(Of TicketTaxesInformation)(cmd)
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePrepaidTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' All the payment-type lookups below have this same shape: a TransactionID as BigInt, the
        ''' connection string passed straight to the helper, and Nothing on any error. The
        ''' difference between them is the stored procedure each one calls.
        ''' </summary>
        Public Function RetrieveCreditCardTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrieveCreditCard_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveCreditCardTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' This lookup follows the pattern above but calls the cash procedure. It returns Nothing
        ''' on failure and a list, possibly empty, otherwise.
        ''' </summary>
        Public Function RetrieveCashTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrieveCash_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveCashTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' This is the same pattern as the card and cash lookups, applied to the player-card
        ''' procedure.
        ''' </summary>
        Public Function RetrievePlayerCardTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrievePlayerCard_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayerCardTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' This is the same pattern, applied to the EFTPOS procedure, with the same
        ''' Nothing-on-error rule.
        ''' </summary>
        Public Function RetrieveEftposTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrieveEftpos_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveEftposTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike the other lookups, this calls a procedure in the htl schema rather than prk. The
        ''' parameters and error handling are otherwise identical.
        ''' </summary>
        Public Function RetrievePostingTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("htl.RetrievePosting_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePostingTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Retrieves the Mobile Payment applied taxes.
        ''' </summary>
        ''' <param name="TransactionID">the MobilePayment Transaction ID (connects to table MobilePayment)</param>
        ''' <param name="conn_string">The connection string</param>
        ''' <returns>Null if it fails, otherwise a list of the applied taxes</returns>
        Public Function RetrieveMobilePaymentTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            ' This is the same pattern as the other payment lookups, applied to the mobile-payment
            ' procedure.
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrieveMobilePayment_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveMobilePaymentTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' This is the same pattern, applied to the comp procedure. A TransactionID that matches
        ''' nothing should produce an empty list rather than Nothing.
        ''' </summary>
        Public Function RetrieveCompTaxes(TransactionID As Long, Optional conn_string As String = "") As List(Of TicketTaxesInformation)
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                ' The Stored Procedure requires an object of type SqlCommand
                cmd = New SqlClient.SqlCommand("prk.RetrieveComp_taxes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = TransactionID
                Return GetListFromCommand(Of TicketTaxesInformation)(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveCompTaxes"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        ''' <summary>
        ''' The result starts at zero and is replaced only when the procedure returns a numeric
        ''' string. For example, "1.25" becomes 1.25, while an empty or non-numeric result leaves 0.
        ''' Exceptions are logged, and the method returns 0 rather than throwing, so a genuine zero
        ''' amount cannot be told apart from a failure. IsNumeric and CType both parse using the
        ''' current culture.
        ''' </summary>
        Public Function RetrieveTaxAmountFromBracket(TaxRate As Decimal, Amount As Decimal, Optional conn_string As String = "", Optional conn As SqlConnection = Nothing) As Decimal
            RetrieveTaxAmountFromBracket = Decimal.Zero
            Dim RetVal As String
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("prk.RetrieveTaxAmountFromBracket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TaxRate", SqlDbType.Decimal)).Value = TaxRate
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Decimal)).Value = Amount
                ' As in RetrievePrepaidTaxes, a non-empty connection string takes priority over
                ' conn. If neither is given, the helper's default connection is used.
                If Not String.IsNullOrEmpty(conn_string) Then
                    RetVal = GetValueFromCommand(cmd, conn_string)
                Else
                    If conn IsNot Nothing Then cmd.Connection = conn
                    RetVal = GetValueFromCommand(cmd)
                End If

                If Not String.IsNullOrEmpty(RetVal) AndAlso IsNumeric(RetVal) Then
                    RetrieveTaxAmountFromBracket = CType(RetVal, Decimal)
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveTaxAmountFromBracket"), ex)
                Return Decimal.Zero
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function


    End Class
End Namespace
