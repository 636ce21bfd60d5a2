' Reads and writes player card transactions through stored procedures in the prk schema, and also
' updates tax lines, looks up a prepaid amount and runs a per-tier visit check for a card. Each
' method builds a stored-procedure SqlCommand, attaches a connection or connection string when the
' caller gives one, and hands the command to an inherited GetListFromCommand,
' GetDataSetFromCommand or GetValueFromCommand call, disposing it in Finally. Writes report
' success through a first-row ErrorNumber column together with a @RowCount output parameter, and
' on an add the new key comes back through @Identity. The configured PropertyID is read again on
' each call that uses it and is sent only when it is above 1.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Namespace ParkingHandler
''' <summary>
''' Typed over PlayerCardTransaction, so the inherited list call returns List(Of
''' PlayerCardTransaction) directly.
''' </summary>
Public Class PlayerCardTransactionDAL
    Inherits GenericDALv2(Of PlayerCardTransaction)


#Region "Functions"

    Public Function RetrievePlayerCardTransactionByParkingTransID(ParkingTransID As Integer, Optional conn_string As String = "", Optional conn As SqlConnection = Nothing) As List(Of PlayerCardTransaction)
        Dim cmdCard As SqlCommand
        Try
            'RetrieveType   -> 1=By ParkingTransID
            cmdCard = New SqlCommand("prk.RetrievePlayerCard_transaction")
            cmdCard.CommandType = CommandType.StoredProcedure
            cmdCard.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = ParkingTransID
            cmdCard.Parameters.Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1
            If conn Is Nothing Then
                conn = New SqlConnection(conn_string)
            End If
            cmdCard.Connection = conn
            Return MyBase.GetListFromCommand(cmdCard)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayerCardTransactionByParkingTransID"), ex)
            Return Nothing
        Finally
            If cmdCard IsNot Nothing Then
                cmdCard.Dispose()
            End If
            cmdCard = Nothing
        End Try
    End Function
    Public Function RetrievePlayerCardTransactionByTicketNumber(TicketNumber As String, Optional conn_string As String = "") As List(Of PlayerCardTransaction)
        Dim cmdCard As SqlCommand
        Try
            'RetrieveType   -> 2=By TicketNumber
            cmdCard = New SqlCommand("prk.RetrievePlayerCard_transaction")
            cmdCard.CommandType = CommandType.StoredProcedure
            cmdCard.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
            cmdCard.Parameters.Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2
            Return MyBase.GetListFromCommand(cmdCard, conn_string)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayerCardTransactionByTicketNumber"), ex)
            Return Nothing
        Finally
            If cmdCard IsNot Nothing Then
                cmdCard.Dispose()
            End If
            cmdCard = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Variant of the ParkingTransID lookup that takes only a connection. When conn is Nothing the
    ''' command reaches GetListFromCommand with no connection set, unlike the first overload, which
    ''' always attaches one. Failures are logged and return Nothing.
    ''' </summary>
    Public Function RetrievePlayerCardTransactionByParkingTransIDUsingConn(ParkingTransID As Integer, Optional conn As SqlConnection = Nothing) As List(Of PlayerCardTransaction)
        Dim cmdCard As SqlCommand
        Try
            'RetrieveType   -> 1=By ParkingTransID
            cmdCard = New SqlCommand("prk.RetrievePlayerCard_transaction")
            cmdCard.CommandType = CommandType.StoredProcedure
            cmdCard.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = ParkingTransID
            cmdCard.Parameters.Add(New SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1

            If conn IsNot Nothing Then
                cmdCard.Connection = conn
            End If
            Return MyBase.GetListFromCommand(cmdCard)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayerCardTransactionByParkingTransID"), ex)
            Return Nothing
        Finally
            If cmdCard IsNot Nothing Then
                cmdCard.Dispose()
            End If
            cmdCard = Nothing
        End Try
    End Function
    Public Function AddUpdateOrDeletePlayerCardTransaction(ByVal PlayerCardTransaction As PlayerCardTransaction, ByVal Action As Integer, ByVal AUI As AuthenticatedUserInformation, Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As Boolean
        Dim cmdDiscount As SqlCommand
        Dim ErrorNumber As Integer
        Dim ds As DataSet
        Try
            cmdDiscount = New SqlCommand("prk.AddUpdateOrDeletePlayerCardTransaction")
            cmdDiscount.CommandType = CommandType.StoredProcedure
            If conn Is Nothing Then
                conn = New SqlConnection(ConnectionString)
            End If
            cmdDiscount.Connection = conn
            ' Only updates and deletes name an existing row, so only they send @TransactionID; an
            ' add never does.
            If Action = BaseObject.ActionType.DeleteValue Or Action = BaseObject.ActionType.UpdateValue Then
                cmdDiscount.Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.Int)).Value = PlayerCardTransaction.TransactionID
            End If
            ' A delete needs nothing but the key, so the field values and @UserID are sent for
            ' every other action.
            If Not Action = BaseObject.ActionType.DeleteValue Then
                cmdDiscount.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = AUI.UserID
                cmdDiscount.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar)).Value = PlayerCardTransaction.Notes
                cmdDiscount.Parameters.Add(New SqlParameter("@PlayerCard", SqlDbType.NVarChar)).Value = PlayerCardTransaction.PlayerCard
                cmdDiscount.Parameters.Add(New SqlParameter("@PlayerCardLevel", SqlDbType.NVarChar)).Value = PlayerCardTransaction.PlayerCardLevel
                cmdDiscount.Parameters.Add(New SqlParameter("@DiscountID", SqlDbType.Int)).Value = PlayerCardTransaction.DiscountID
                cmdDiscount.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Money)).Value = PlayerCardTransaction.Amount
                cmdDiscount.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.NVarChar)).Value = PlayerCardTransaction.ParkingTransID
                cmdDiscount.Parameters.Add(New SqlParameter("@CustomerName", SqlDbType.NVarChar)).Value = PlayerCardTransaction.CustomerName
                cmdDiscount.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = PlayerCardTransaction.TicketNumber
                cmdDiscount.Parameters.Add(New SqlParameter("@TransactionDateTime", SqlDbType.DateTime)).Value = PlayerCardTransaction.TransactionDateTime
                cmdDiscount.Parameters.Add(New SqlParameter("@PointsRedeemed", SqlDbType.NVarChar)).Value = PlayerCardTransaction.PointsRedeemed
                cmdDiscount.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = PlayerCardTransaction.LocationID
                cmdDiscount.Parameters.Add(New SqlParameter("@TipAmount", SqlDbType.Money)).Value = PlayerCardTransaction.TipAmount
                cmdDiscount.Parameters.Add(New SqlParameter("@ReferenceNumber", SqlDbType.NVarChar)).Value = PlayerCardTransaction.ReferenceNumber
                cmdDiscount.Parameters.Add(New SqlParameter("@RateID", SqlDbType.NVarChar)).Value = PlayerCardTransaction.RateID
            End If
            cmdDiscount.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmdDiscount.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmdDiscount.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' AUI is read here for every action, including deletes, so it must not be Nothing;
            ' @Username is sent only when it is non-empty.
            If Not String.IsNullOrEmpty(AUI.Username) Then
                cmdDiscount.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
            End If
            ' The procedure is expected to return a status row whose ErrorNumber column is 0 on
            ' success; the output parameters are read only after this call returns.
            ds = MyBase.GetDataSetFromCommand(cmdDiscount)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ErrorNumber = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                        If ErrorNumber = 0 Then 'No error
                            If cmdDiscount.Parameters.Contains("@RowCount") Then
                                ' Zero affected rows with ErrorNumber 0 still returns False,
                                ' logged only as a warning.
                                If (CInt(cmdDiscount.Parameters("@RowCount").Value) > 0) Then
                                    'Everything went well, update PlayerCardTransaction and return true
                                    AddUpdateOrDeletePlayerCardTransaction = True
                                    If Action = BaseObject.ActionType.AddValue Then
                                        If cmdDiscount.Parameters.Contains("@Identity") Then
                                            ' Only an add gives the object its new key; updates
                                            ' and deletes leave TransactionID as it was passed.
                                            PlayerCardTransaction.TransactionID = CInt(cmdDiscount.Parameters("@Identity").Value)
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeletePlayerCardTransaction = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else 'Error
                            AddUpdateOrDeletePlayerCardTransaction = False
                            ' The error row's ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine
                            ' and ErrorMessage columns all go into the log entry.
                            _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeletePlayerCardTransaction", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                        End If
                    Else
                        AddUpdateOrDeletePlayerCardTransaction = False
                        _log.Error(String.Format("An error ocurred on method {0}, PlayerCardTransactionDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeletePlayerCardTransaction"))
                    End If
                Else
                    AddUpdateOrDeletePlayerCardTransaction = False
                    _log.Error(String.Format("An error ocurred on method {0}, PlayerCardTransactionDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeletePlayerCardTransaction"))
                End If
            Else
                AddUpdateOrDeletePlayerCardTransaction = False
                _log.Error(String.Format("An error ocurred on method {0}, PlayerCardTransactionDAL. DS variable is nothing", "AddUpdateOrDeletePlayerCardTransaction"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, PlayerCardTransactionDAL.", "AddUpdateOrDeletePlayerCardTransaction"), ex)
            AddUpdateOrDeletePlayerCardTransaction = False
            ' Rethrown after logging, so unlike the retrieve methods a failed write reaches the
            ' caller as an exception, not as the False set above.
            Throw
        Finally
            If cmdDiscount IsNot Nothing Then
                cmdDiscount.Dispose()
            End If
            cmdDiscount = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If

        End Try

    End Function
    ''' <summary>
    ''' Writes each tax line for one transaction through prk.UpdatePlayerCardTaxAmount, reusing one
    ''' command. It returns True only when every call returned "1". For three taxes answering "1",
    ''' "0", "1", bResult turns True on the second and the method returns False. The loop continues
    ''' after a failing item, and an empty list returns True. Without a ConnectionString no
    ''' connection is attached here.
    ''' </summary>
    Public Function UpdatePlayerCardTaxes(lTransactionID As Long, Taxes As List(Of TicketTaxesInformation), Optional ConnectionString As String = "") As Boolean

        Dim bResult As Boolean = False
        Dim cmdPlayerCardTax As SqlCommand

        Try
            cmdPlayerCardTax = New System.Data.SqlClient.SqlCommand("prk.UpdatePlayerCardTaxAmount")
            cmdPlayerCardTax.CommandType = CommandType.StoredProcedure
            If Not String.IsNullOrEmpty(ConnectionString) Then
                cmdPlayerCardTax.Connection = New System.Data.SqlClient.SqlConnection(ConnectionString)
            End If
            For x = 0 To Taxes.Count - 1

                ' Clearing is required because the same command is reused; without it the second
                ' item would add duplicate parameter names.
                cmdPlayerCardTax.Parameters.Clear()
                cmdPlayerCardTax.Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = lTransactionID
                cmdPlayerCardTax.Parameters.Add(New SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes.Item(x).TaxID
                cmdPlayerCardTax.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes.Item(x).Amount
                cmdPlayerCardTax.Parameters.Add(New SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes.Item(x).ApplyOrder

                ' bResult marks a failure: it becomes True once any item's result differs from "1"
                ' and is never reset.
                If Not GetValueFromCommand(cmdPlayerCardTax) = "1" Then
                    bResult = True
                End If
            Next
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, PlayerCardTransactionDAL.", "UpdatePlayerCardTaxes"), ex)
            Throw
        Finally
            If cmdPlayerCardTax IsNot Nothing Then
                cmdPlayerCardTax.Dispose()
            End If
            cmdPlayerCardTax = Nothing
        End Try

        ' Negating bResult turns "some item failed" into the method's success value.
        Return Not bResult 'Inverted because this function is primary used by POSTransactionHandler, so if will return false information will failt

    End Function

    '' [prk.GetPrepaidPlayerCardAmount]
    Public Function GetPrepaidPlayerCardAmount(TicketNumber As String, PaidDateTime As DateTime, Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As Decimal
        ' Returns the amount that prk.GetPrepaidPlayerCardAmount yields for TicketNumber and
        ' PaidDateTime, as a Decimal, or 0 when the result is empty. A non-empty ConnectionString
        ' wins, and conn is used only when ConnectionString is empty. Errors are logged and
        ' rethrown.
        Dim cmdPrepaidPC As SqlCommand = Nothing
        Dim stResult As String
        GetPrepaidPlayerCardAmount = 0

        Try

            cmdPrepaidPC = New SqlCommand("prk.GetPrepaidPlayerCardAmount")
            cmdPrepaidPC.CommandType = CommandType.StoredProcedure
            cmdPrepaidPC.Parameters.Clear()
            ' This parameter uses the name-and-value constructor, so its SQL type is inferred from
            ' the String value instead of being set.
            cmdPrepaidPC.Parameters.Add(New SqlParameter("@TicketNumber", TicketNumber))
            ' The time is sent as text in a fixed invariant-culture pattern with a 24-hour clock,
            ' so the string does not depend on regional settings; half past two in the afternoon
            ' is written 14:30:00.
            cmdPrepaidPC.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.NVarChar)).Value = PaidDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            ' PropertyID is sent only for values above 1; with the default "1" the parameter is
            ' left off.
            If _PropertyID > 1 Then
                cmdPrepaidPC.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            If Not String.IsNullOrEmpty(ConnectionString) Then
                stResult = GetValueFromCommand(cmdPrepaidPC, ConnectionString)
            Else
                If conn IsNot Nothing Then
                    cmdPrepaidPC.Connection = conn
                End If
                stResult = GetValueFromCommand(cmdPrepaidPC)
            End If

            ' In Visual Basic a Nothing string compares equal to String.Empty, so a Nothing result
            ' also gives 0. Convert.ToDecimal parses with the current culture, so "12.50" gives
            ' 12.50 where the decimal separator is a period.
            If stResult <> String.Empty Then
                GetPrepaidPlayerCardAmount = Convert.ToDecimal(stResult)
            Else
                GetPrepaidPlayerCardAmount = 0
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "GetPrepaidPlayerCardAmount"), ex)
            Throw
        Finally
            If cmdPrepaidPC IsNot Nothing Then
                cmdPrepaidPC.Dispose()
            End If
            cmdPrepaidPC = Nothing

        End Try

    End Function
    ''  [prk].[CheckPlayerCardVisitsPerTier]
    Public Function AllowToUsePlayerCardBasisOnTheTier(Playercard As String, Tier As String) As Boolean
        ' Asks [prk].[CheckPlayerCardVisitsPerTier] whether the card may be used at its tier. The
        ' answer is True only when the first table has exactly one row and its first column
        ' converts to True. No data set, no table, zero rows or several rows all give False.
        ' Exceptions are logged and swallowed as False, so a database failure reads the same as a
        ' refusal.
        Dim cmdCardTier As SqlCommand
        Dim ds As DataSet
        AllowToUsePlayerCardBasisOnTheTier = False
        Try
            cmdCardTier = New SqlCommand("[prk].[CheckPlayerCardVisitsPerTier]")
            cmdCardTier.CommandType = CommandType.StoredProcedure
            cmdCardTier.Parameters.Clear()
            ' Empty card or tier values are left off the call instead of being sent as empty
            ' strings.
            If Not String.IsNullOrEmpty(Playercard) Then

                cmdCardTier.Parameters.Add("@Playercard", SqlDbType.NVarChar).Value = Playercard
            End If
            If Not String.IsNullOrEmpty(Tier) Then

                cmdCardTier.Parameters.Add("@Tier", SqlDbType.NVarChar).Value = Tier
            End If

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdCardTier.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ds = GetDataSetFromCommand(cmdCardTier)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count = 0 Then
                        AllowToUsePlayerCardBasisOnTheTier = False
                    ElseIf ds.Tables(0).Rows.Count = 1 Then
                        AllowToUsePlayerCardBasisOnTheTier = CBool(ds.Tables(0).Rows(0).Item(0))
                    Else
                        AllowToUsePlayerCardBasisOnTheTier = False
                    End If
                Else
                    AllowToUsePlayerCardBasisOnTheTier = False
                End If
            Else
                AllowToUsePlayerCardBasisOnTheTier = False
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, PlayerCardTransactionDAL.", "AllowToUsePlayerCardBasisOnTheTier"), ex)
            AllowToUsePlayerCardBasisOnTheTier = False
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If cmdCardTier IsNot Nothing Then
                cmdCardTier.Dispose()
            End If
            cmdCardTier = Nothing
            ' Forces a full garbage collection on every call, on success and failure alike.
            GC.Collect()
        End Try
    End Function


#End Region

End Class
End Namespace
