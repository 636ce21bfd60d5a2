' Wraps the stored procedures for mobile payment transactions. Four lookups share
' prk.RetrieveMobilePayment_transaction and differ only in their key parameter and @RetrieveType
' code: 1 for parking transaction id, 2 for transaction number, 3 for ticket number and 4 for card
' last four digits. The add/update/delete method reads a status row plus output parameters, the
' prepaid amount method reads one scalar, and the tax method makes one procedure call per tax
' line. Each method builds its own SqlCommand, executes it through the inherited GenericDALv2
' helpers and disposes it in Finally. A connection comes from a caller-supplied SqlConnection,
' from a connection string, or from neither, and each method picks among these differently.
' Lookups log and return Nothing on failure, while the other three methods log and rethrow.
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient
Imports CommonUtilities
Namespace ParkingHandler
Public Class MobilePaymentTransactionDAL
    Inherits GenericDALv2(Of MobilePaymentTransaction)

    ''' <summary>
    ''' The connection string is forwarded to the base helper as given, empty by default. Any
    ''' exception yields Nothing rather than an empty list.
    ''' </summary>
    Public Function RetrieveMobilePaymentTransactionByParkingTransID(ParkingTransID As Integer, Optional conn_string As String = "") As List(Of MobilePaymentTransaction)
        Dim msr As List(Of MobilePaymentTransaction)
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand("prk.RetrieveMobilePayment_transaction")
            command.CommandType = CommandType.StoredProcedure
            With command.Parameters
                .Add(New SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = ParkingTransID
                .Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1
            End With

            msr = MyBase.GetListFromCommand(command, conn_string)

            Return msr
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveMobilePaymentTransactionByParkingTransID"), ex)
            msr = Nothing
            Return msr
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only the first returned row is used. An empty result makes the (0) index throw, which the
    ''' Catch turns into Nothing with an error log, so "not found" and "failed" look the same to the
    ''' caller.
    ''' </summary>
    Public Function RetrieveMobilePaymentTransactionByTransactionNumber(TransactionNumber As String, Optional ConnectionString As String = "") As MobilePaymentTransaction
        Dim msr As MobilePaymentTransaction
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand("prk.RetrieveMobilePayment_transaction")
            command.CommandType = CommandType.StoredProcedure
            With command.Parameters
                .Add(New SqlParameter("@TransactionNumber", SqlDbType.NVarChar)).Value = TransactionNumber
                .Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2
            End With

            msr = MyBase.GetListFromCommand(command, ConnectionString)(0)

            Return msr
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveMobilePaymentTransactionByTransactionNumber"), ex)
            msr = Nothing
            Return msr
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
    End Function

    Public Function RetrieveMobilePaymentTransactionByTicketNumber(TicketNumber As String, Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As List(Of MobilePaymentTransaction)
        Dim msr As List(Of MobilePaymentTransaction)
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand("prk.RetrieveMobilePayment_transaction")
            command.CommandType = CommandType.StoredProcedure
            With command.Parameters
                .Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
                .Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 3
            End With
            ' A caller-supplied connection takes precedence. Otherwise one is built from
            ' ConnectionString, even when that string is empty, and it is attached to the command
            ' instead of being passed to the base helper.
            If conn Is Nothing Then
                conn = New SqlConnection(ConnectionString)
            End If

            command.Connection = conn

            msr = MyBase.GetListFromCommand(command)

            Return msr
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveMobilePaymentTransactionByTicketNumber"), ex)
            msr = Nothing
            Return msr
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
    End Function


    Public Function RetrieveMobilePaymentTransactionByLast4Numbers(Last4Number As String, Optional ConnectionString As String = "") As List(Of MobilePaymentTransaction)
        Dim msr As List(Of MobilePaymentTransaction)
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand("prk.RetrieveMobilePayment_transaction")
            command.CommandType = CommandType.StoredProcedure
            With command.Parameters
                .Add(New SqlParameter("@CardLast4Number", SqlDbType.NVarChar)).Value = Last4Number
                .Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 4
            End With
            ' Unlike the ticket lookup, a connection is attached only for a non-empty string.
            ' Otherwise the command reaches the base helper with no connection set.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                command.Connection = New SqlConnection(ConnectionString)
            End If

            msr = MyBase.GetListFromCommand(command)

            Return msr
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveMobilePaymentTransactionByLast4Numbers"), ex)
            msr = Nothing
            Return msr
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
    End Function

    Public Function AddUpdateOrDeleteMobilePaymentTransaction(MobilePaymentTransaction As MobilePaymentTransaction, Action As Integer _
                                                         , AUI As AuthenticatedUserInformation, Optional conn As SqlConnection = Nothing,
                                                         Optional conn_str As String = "") As Boolean

        Dim ErrorNumber As Integer
        Dim command As SqlCommand = Nothing
        Dim DS As DataSet = Nothing

        Try
            command = New SqlCommand("prk.AddUpdateOrDeleteMobilePaymentTransaction")
            command.CommandType = System.Data.CommandType.StoredProcedure

            ' A passed connection wins over conn_str, and a new connection is built from conn_str
            ' even when it is empty.
            If conn Is Nothing Then
                conn = New SqlConnection(conn_str)
            End If
            command.Connection = conn


            'add the TransactionID parameter to the stored procedure if this is an edit or delete
            With command
                If Action = 3 Or Action = 2 Then
                    .Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.Int)).Value = MobilePaymentTransaction.TransactionID
                End If
                .Parameters.Add(New SqlParameter("@TransactionType", SqlDbType.NChar)).Value = MobilePaymentTransaction.TransactionType
                'if no authenticated user, get UserID from MobilePaymentTransaction object
                If AUI.UserID > 0 Then
                    .Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = AUI.UserID
                Else
                    .Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = MobilePaymentTransaction.UserID
                End If
                .Parameters.Add(New SqlParameter("@Comment", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.Comment
                .Parameters.Add(New SqlParameter("@Amount", SqlDbType.Money)).Value = MobilePaymentTransaction.Amount
                .Parameters.Add(New SqlParameter("@ConvenienceFee", SqlDbType.Float)).Value = MobilePaymentTransaction.ConvenienceFee
                .Parameters.Add(New SqlParameter("@Approval", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.Approval
                .Parameters.Add(New SqlParameter("@StatusCode", SqlDbType.Char)).Value = MobilePaymentTransaction.StatusCode
                .Parameters.Add(New SqlParameter("@TransactionDateTime", SqlDbType.DateTime)).Value = MobilePaymentTransaction.TransactionDateTime
                .Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.ParkingTransID
                .Parameters.Add(New SqlParameter("@MobilePaymentTypeID", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.MobilePaymentTypeID
                .Parameters.Add(New SqlParameter("@CustomerName", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.CustomerName
                .Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.TicketNumber
                .Parameters.Add(New SqlParameter("@TransactionNumber", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.TransactionNumber
                .Parameters.Add(New SqlParameter("@CardType", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.CardType
                .Parameters.Add(New SqlParameter("@ExpirationDate", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.ExpirationDate
                .Parameters.Add(New SqlParameter("@CardLast4Numbers", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.CardLast4Numbers
                .Parameters.Add(New SqlParameter("@ReferenceNumber", SqlDbType.NVarChar)).Value = MobilePaymentTransaction.ReferenceNumber
                .Parameters.Add(New SqlParameter("@TipAmount", SqlDbType.Float)).Value = MobilePaymentTransaction.TipAmount
                .Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = MobilePaymentTransaction.LocationID
                .Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' These output parameters are read after execution: @RowCount decides success and
                ' @Identity carries the new key on an add.
                .Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                .Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' With no username the parameter is left out of the call altogether instead of
                ' being sent as null.
                If Not String.IsNullOrEmpty(AUI.Username) Then
                    .Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
                End If
            End With

            'Run the command
            DS = MyBase.GetDataSetFromCommand(command)
            If Not DS Is Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The procedure reports its outcome in the first row of the first table.
                        ' ErrorNumber 0 means success, and any other value is logged together with
                        ' the severity, state, procedure, line and message columns of that same
                        ' row.
                        ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                        If ErrorNumber = 0 Then
                            If command.Parameters.Contains("@RowCount") Then
                                ' For example, an @RowCount of 1 returns True, while 0 returns
                                ' False with a warning. A DBNull output makes CInt throw, which
                                ' goes to the Catch and is rethrown.
                                If CInt(command.Parameters.Item("@RowCount").Value) > 0 Then
                                    AddUpdateOrDeleteMobilePaymentTransaction = True
                                    'check for add
                                    If Action = 1 Then
                                        If command.Parameters.Contains("@Identity") Then
                                            ' The key is copied back only for Action 1, so callers
                                            ' can keep using the same object after an insert.
                                            MobilePaymentTransaction.TransactionID = CInt(command.Parameters.Item("@Identity").Value)
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteMobilePaymentTransaction = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteMobilePaymentTransaction = False
                            _log.Error(String.Format("An error ocurred on method {0}, CreditCardTransactionDAL. " &
                                            "ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} " _
                                            , "AddUpdateOrDeleteMobilePaymentTransaction" _
                                            , DS.Tables(0).Rows(0).Item("ErrorNumber") _
                                            , DS.Tables(0).Rows(0).Item("ErrorSeverity") _
                                            , DS.Tables(0).Rows(0).Item("ErrorState") _
                                            , DS.Tables(0).Rows(0).Item("ErrorProcedure") _
                                            , DS.Tables(0).Rows(0).Item("ErrorLine") _
                                            , DS.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        AddUpdateOrDeleteMobilePaymentTransaction = False
                        _log.Error(String.Format("An error ocurred on method {0}, CreditCardTransactionDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteMobilePaymentTransaction"))

                    End If
                Else
                    AddUpdateOrDeleteMobilePaymentTransaction = False
                    _log.Error(String.Format("An error ocurred on method {0}, CreditCardTransactionDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteMobilePaymentTransaction"))

                End If
            Else
                AddUpdateOrDeleteMobilePaymentTransaction = False
                _log.Error(String.Format("An error ocurred on method {0}, CreditCardTransactionDAL. DS variable is nothing", "AddUpdateOrDeleteMobilePaymentTransaction"))

            End If


        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, CreditCardTransactionDAL.", "AddUpdateOrDeleteMobilePaymentTransaction"), ex)
            AddUpdateOrDeleteMobilePaymentTransaction = False
            ' The rethrow means the caller receives the exception, not the False assigned just
            ' above.
            Throw
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
            If Not DS Is Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Returns the scalar from prk.GetPrepaidMobilePaymentAmount as a Decimal, or 0 when the
    ''' procedure returns nothing.
    ''' </summary>
    Public Function GetPrepaidMobilePaymentAmount(TicketNumber As String, PaidDateTime As DateTime, Optional ConnectionString As String = "", Optional Conn As SqlConnection = Nothing) As Decimal
        Dim MinutesPurchased As String
        GetPrepaidMobilePaymentAmount = 0

        Dim command As SqlCommand = Nothing
        Try
            command = New SqlCommand("prk.GetPrepaidMobilePaymentAmount")
            command.CommandType = System.Data.CommandType.StoredProcedure
            command.Parameters.Clear()
            ' This constructor infers the parameter type from the string value, so no explicit
            ' SqlDbType or size is set.
            command.Parameters.Add(New SqlParameter("@TicketNumber", TicketNumber))
            ' Formatting with the invariant culture keeps the text independent of the machine's
            ' locale. For example, a time of 9:05:30 PM is sent as 21:05:30 after the date part.
            command.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.NVarChar)).Value = PaidDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' PropertyID comes from configuration with a default of "1" and is sent only when
            ' greater than 1. A configured 3 sends 3, while a missing setting sends no parameter.
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' A non-empty ConnectionString takes precedence, and Conn is used only when the string
            ' is empty. With neither, the command goes to the helper with no connection set.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                MinutesPurchased = GetValueFromCommand(command, ConnectionString)
            Else
                If Not Conn Is Nothing Then
                    command.Connection = Conn
                End If

                MinutesPurchased = GetValueFromCommand(command)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so a null scalar also yields
            ' 0. Convert.ToDecimal parses with the current culture, and non-numeric text throws
            ' into the Catch, where it is rethrown.
            If MinutesPurchased <> String.Empty Then
                GetPrepaidMobilePaymentAmount = Convert.ToDecimal(MinutesPurchased)
            Else
                GetPrepaidMobilePaymentAmount = 0
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "GetPrepaidMobilePaymentAmount"), ex)
            Throw
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs prk.UpdateMobilePaymentTaxAmount once per tax line on a single reused command. It
    ''' returns True only if every call returned "1". For example, results "1", "0", "1" set
    ''' response to True on the second line and the method returns False, but the third line still
    ''' runs. An empty list skips the loop and returns True.
    ''' </summary>
    Public Function UpdateMobilePaymentTaxes(lTransactionID As Int64, Taxes As List(Of TicketTaxesInformation), Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As Boolean
        Dim response As Boolean = False

        Dim command As SqlCommand = Nothing

        Try

            command = New SqlCommand("prk.UpdateMobilePaymentTaxAmount")
            command.CommandType = System.Data.CommandType.StoredProcedure
            If Not conn Is Nothing Then
                command.Connection = conn
            End If

            For i As Integer = 0 To Taxes.Count - 1

                ' Clearing is needed because the command is reused. Without it, the second tax
                ' line would carry duplicate parameter names.
                command.Parameters.Clear()
                command.Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = lTransactionID
                command.Parameters.Add(New SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes(i).TaxID
                command.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes(i).Amount
                command.Parameters.Add(New SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes(i).ApplyOrder

                Dim strValue As String = GetValueFromCommand(command, ConnectionString)
                If Not strValue = "1" Then
                    response = True

                End If
            Next


        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, MobilePaymentTransactionDAL.", "UpdateMobilePaymentTaxes"), ex)

            Throw
        Finally

            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try

        ' Response marks a failure, so its negation is the success flag.
        Return Not response
    End Function

End Class
End Namespace
