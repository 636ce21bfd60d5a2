' Reads and writes cash payment records for parking transactions through stored procedures, using
' the inherited GenericDALv2 helpers (GetListFromCommand, GetDataSetFromCommand,
' GetValueFromCommand) to run each command. Every method builds its own SqlCommand, picks a
' connection from its optional arguments, runs the command, and disposes it in Finally. The three
' reads share one procedure and choose the lookup through @RetrieveType. The write method sends an
' action code, then judges the outcome from a status row plus output parameters. Tax amounts and
' prepaid totals each use their own procedure.
Imports System.Data.SqlClient
Imports Commonutilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class CashTransactionDAL
    Inherits GenericDALv2(Of CashTransaction)
    ''' <summary>
    ''' Returns the cash rows for one parking transaction, or Nothing if anything throws, so callers
    ''' must tell Nothing (failure) apart from an empty list (no rows). When no connection is
    ''' passed, one is built from conn_string.
    ''' </summary>
    Public Function RetrieveCashTransactionByParkingTransID(ParkingTransID As Integer, Optional conn_string As String = "", Optional conn As SqlConnection = Nothing) As List(Of CashTransaction)
        Dim Command As SqlCommand
        Try
            Command = New SqlCommand("prk.RetrieveCash_transaction")
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = ParkingTransID
            ' @RetrieveType 1 makes the shared procedure filter by @ParkingTransID;
            ' RetrieveCashTransactionByTicketNumber sends 2 for the ticket lookup instead.
            Command.Parameters.Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1

            ' A caller-supplied connection takes precedence over conn_string; this method only
            ' attaches it and never opens or closes it itself.
            If conn Is Nothing Then
                conn = New SqlConnection(conn_string)
            End If
            Command.Connection = conn

            Return GetListFromCommand(Command)
        Catch ex As Exception
            _log.Error($"An error ocurred on method {NameOf(RetrieveCashTransactionByParkingTransID)}, ParkingHandler.", ex)
            Return Nothing
        Finally
            ' Finally runs on both the return path and the error path, so the command is released
            ' either way.
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query as RetrieveCashTransactionByParkingTransID but with no connection string
    ''' fallback: when conn is Nothing the command reaches GetListFromCommand with no connection
    ''' set.
    ''' </summary>
    Public Function RetrieveCashTransactionByParkingTransIDUsingConn(ParkingTransID As Integer, Optional conn As SqlConnection = Nothing) As List(Of CashTransaction)
        Dim Command As SqlCommand
        Try
            Command = New SqlCommand("prk.RetrieveCash_transaction")
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = ParkingTransID
            Command.Parameters.Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1

            If conn IsNot Nothing Then
                Command.Connection = conn
            End If

            Return GetListFromCommand(Command)
        Catch ex As Exception
            _log.Error($"An error ocurred on method {NameOf(RetrieveCashTransactionByParkingTransIDUsingConn)}, ParkingHandler.", ex)
            Return Nothing
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
        End Try
    End Function

    Public Function RetrieveCashTransactionByTicketNumber(TicketNumber As String, Optional ConnectionString As String = "") As List(Of CashTransaction)
        Dim Command As SqlCommand
        Try
            Command = New SqlCommand("prk.RetrieveCash_transaction")
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
            Command.Parameters.Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2
            If Not String.IsNullOrEmpty(ConnectionString) Then
                Command.Connection = New SqlConnection(ConnectionString)
            End If
            Return GetListFromCommand(Command)
        Catch ex As Exception
            _log.Error($"An error ocurred on method {NameOf(RetrieveCashTransactionByTicketNumber)}, ParkingHandler.", ex)
            Return Nothing
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
        End Try
    End Function

    Public Function AddUpdateOrDeleteCashTransaction(ByRef CashTransaction As CashTransaction, ByVal Action As Integer, AUI As AuthenticatedUserInformation, Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As Boolean
        Dim Command As SqlCommand
        Dim ErrorID As Integer
        Dim Resultado As Boolean
        Dim DS As DataSet
        Try
            Command = New SqlCommand("prk.AddUpdateOrDeleteCashTransaction")
            Command.CommandType = CommandType.StoredProcedure
            ' Here the passed connection wins; without one, a new connection is built from
            ' ConnectionString.
            If conn Is Nothing Then
                Command.Connection = New SqlConnection(ConnectionString)
            Else
                Command.Connection = conn
            End If
            ' Actions 2 and 3 address an existing row by @TransactionID; Action 1 sends no key and
            ' gets one back through @Identity.
            If Action = 3 Or Action = 2 Then
                Command.Parameters.Add("@TransactionID", SqlDbType.Int).Value = CashTransaction.TransactionID
            End If
            ' Action 3 sends only the key, so the data fields below go out for every other Action
            ' value.
            If Action <> 3 Then
                _log.Info($"AddUpdateOrDeleteCashTransaction AUI.UserID = {AUI.UserID}")
                Command.Parameters.Add("@UserID", SqlDbType.Int).Value = AUI.UserID
                Command.Parameters.Add("@Amount", SqlDbType.Money).Value = CashTransaction.Amount
                _log.Info($"AddUpdateOrDeleteCashTransaction StatusCode = {CashTransaction.StatusCode}")
                Command.Parameters.Add("@StatusCode", SqlDbType.Char).Value = CashTransaction.StatusCode
                Command.Parameters.Add("@TransactionDateTime", SqlDbType.DateTime).Value = CashTransaction.TransactionDateTime
                Command.Parameters.Add("@ParkingTransID", SqlDbType.NVarChar).Value = CashTransaction.ParkingTransID
                Command.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = CashTransaction.TicketNumber
                Command.Parameters.Add("@LocationID", SqlDbType.Int).Value = CashTransaction.LocationID
                Command.Parameters.Add("@TipAmount", SqlDbType.Money).Value = CashTransaction.TipAmount
                Command.Parameters.Add("@AmountTendered", SqlDbType.Money).Value = CashTransaction.AmountTendered
                Command.Parameters.Add("@ReferenceNumber", SqlDbType.NVarChar).Value = CashTransaction.ReferenceNumber
                Command.Parameters.Add("@RateID", SqlDbType.NVarChar).Value = CashTransaction.RateID
                ' A CashTypeID of 0 or below is left out, so @CashTypeID takes whatever the
                ' procedure itself does without it.
                If CashTransaction.CashTypeID > 0 Then
                    Command.Parameters.Add("@CashTypeID", SqlDbType.Int).Value = CashTransaction.CashTypeID
                End If
            End If
            Command.Parameters.Add("@Action", SqlDbType.Int).Value = Action
            ' @RowCount and @Identity are filled by the procedure, and their values are read only
            ' after GetDataSetFromCommand returns.
            Command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
            Command.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output
            ' @Username is sent only when AUI carries a non-empty name.
            If Not String.IsNullOrEmpty(AUI.Username) Then
                Command.Parameters.Add("@Username", SqlDbType.NVarChar).Value = AUI.Username
            End If
            ' The procedure reports its outcome as a status row in the first table. That row
            ' carries ErrorNumber and, on failure, ErrorSeverity, ErrorState, ErrorProcedure,
            ' ErrorLine and ErrorMessage, which are copied into the log.
            DS = MyBase.GetDataSetFromCommand(Command)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' ErrorNumber 0 means success and any other value goes to the logged
                        ' failure branch. Example: ErrorNumber 0 with @RowCount 1 on Action 1
                        ' returns True and copies @Identity into TransactionID; ErrorNumber 0 with
                        ' @RowCount 0 returns False and logs only a warning.
                        ErrorID = CInt(DS.Tables(0).Rows(0)("ErrorNumber"))
                        If ErrorID = 0 Then
                            If Command.Parameters.Contains("@RowCount") Then
                                If CInt(Command.Parameters("@RowCount").Value) > 0 Then
                                    Resultado = True
                                    If Action = 1 Then
                                        If Command.Parameters.Contains("@Identity") Then
                                            CashTransaction.TransactionID = CInt(Command.Parameters("@Identity").Value)
                                        End If
                                    End If
                                Else
                                    Resultado = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            Resultado = False
                            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteCashTransaction)}, VehicleDAL. ErrorNumer:{DS.Tables(0).Rows(0)("ErrorNumber")}, Severity:{DS.Tables(0).Rows(0)("ErrorSeverity")}, State:{DS.Tables(0).Rows(0)("ErrorState")}, Procedure:{DS.Tables(0).Rows(0)("ErrorProcedure")}, Line:{DS.Tables(0).Rows(0)("ErrorLine")}, Message:{DS.Tables(0).Rows(0)("ErrorMessage")} ")
                        End If
                    Else
                        Resultado = False
                        _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteCashTransaction)}, CashTransactionDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                    End If
                Else
                    Resultado = False
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteCashTransaction)}, CashTransactionDAL. DS.Tables = 0, expecting > 0 ")
                End If
            Else
                Resultado = False
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteCashTransaction)}, CashTransactionDAL. DS variable is nothing")
            End If
        Catch ex As Exception
            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteCashTransaction)}, CashTransactionDAL.", ex)
            Resultado = False
            ' Throw keeps the original stack trace; the Finally block still disposes the command
            ' and the DataSet before the exception leaves.
            Throw
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Writes one tax amount per entry in Taxes for the given transaction, reusing one command. The
    ''' result is True only when every call returns "1", or when Taxes is empty; any other value
    ''' makes it False, but the remaining taxes are still written. Example: returns "1", "0", "1"
    ''' set lRes on the second pass, so the method returns False.
    ''' </summary>
    Public Function UpdateCashTaxes(lTransactionID As Long, Taxes As List(Of TicketTaxesInformation)) As Boolean
        Dim Command As SqlCommand
        Dim lRes As Boolean = False
        Try
            Command = New SqlCommand("prk.UpdateCashTaxAmount")
            Command.CommandType = CommandType.StoredProcedure
            For iTaxIndex = 0 To Taxes.Count - 1
                ' Clearing the parameters on each pass makes the command carry only the current
                ' tax's four values.
                Command.Parameters.Clear()
                Command.Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = lTransactionID
                Command.Parameters.Add(New SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes(iTaxIndex).TaxID
                Command.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes(iTaxIndex).Amount
                Command.Parameters.Add(New SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes(iTaxIndex).ApplyOrder
                Dim nErrorID = GetValueFromCommand(Command)
                If nErrorID <> "1" Then
                    lRes = True
                End If
            Next

        Catch ex As Exception
            _log.Error($"An error ocurred on method {NameOf(UpdateCashTaxes)}, CashTransactionDAL.", ex)
            Throw
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
        End Try
        Return Not lRes
    End Function

    ''' <summary>
    ''' Returns the prepaid cash amount for a ticket at a paid time, or 0 when the procedure gives
    ''' an empty value; exceptions are logged and rethrown. For the connection, a non-empty
    ''' ConnectionString is passed to GetValueFromCommand; otherwise Conn is attached if given;
    ''' otherwise the command runs with no connection set.
    ''' </summary>
    Public Function GetPrepaidCashAmount(ByVal TicketNumber As String, ByVal PaidDateTime As Date, Optional ConnectionString As String = "", Optional Conn As SqlConnection = Nothing) As Decimal
        Dim dResult As Decimal = 0
        Dim sResult As String
        Dim Command As SqlCommand = Nothing
        Try
            Command = New SqlCommand("prk.GetPrepaidCashAmount")
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.Clear()
            Command.Parameters.Add(New SqlParameter("@TicketNumber", TicketNumber))
            ' The time is sent as invariant-culture text in yyyy-MM-dd HH:mm:ss form, so the
            ' layout does not depend on the thread culture. Fractional seconds are dropped.
            Command.Parameters.Add("@PaidDateTime", SqlDbType.NVarChar).Value = PaidDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' PropertyID is read from configuration as text, with "1" as the default, and is
            ' compared numerically with 1. @PropertyID is sent only when it is above 1; for
            ' example, a configured "4" sends @PropertyID = 4, while the default sends nothing.
            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then Command.Parameters.Add("@PropertyID", SqlDbType.Int).Value = _PropertyID
            If Not String.IsNullOrEmpty(ConnectionString) Then
                sResult = GetValueFromCommand(Command, ConnectionString)
            Else
                If Conn IsNot Nothing Then
                    Command.Connection = Conn
                End If
                sResult = GetValueFromCommand(Command)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so a null result also yields
            ' 0. A non-numeric result makes Convert.ToDecimal throw into the Catch.
            If sResult <> String.Empty Then
                dResult = Convert.ToDecimal(sResult)
            Else
                dResult = 0
            End If
        Catch ex As Exception
            _log.Error($"An error ocurred on method {NameOf(GetPrepaidCashAmount)}, ParkingHandler.", ex)
            Throw
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
        End Try
        Return dResult
    End Function
End Class
End Namespace
