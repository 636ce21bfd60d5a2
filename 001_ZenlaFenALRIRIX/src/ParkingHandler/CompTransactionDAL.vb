' Reads and writes comp transaction rows through stored procedures in the prk schema, handing each
' SqlCommand it builds to the inherited GenericDALv2 helpers (GetListFromCommand,
' GetDataSetFromCommand, GetValueFromCommand) to run it. Both lookups use the one procedure
' prk.RetrieveComp_transaction, and @RetrieveType picks whether it matches by parking transaction
' ID (1) or by ticket number (2). The add/update/delete method decides success from the
' procedure's error row and its @RowCount output, and on an add copies @Identity back onto the
' caller's object. Tax lines and the prepaid comp total go through their own procedures, and every
' method disposes its command in Finally.
Imports CommonUtilities
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler

   ''' <summary>
   ''' The generic base returns result rows as CompTransaction objects, so the methods here only
   ''' build commands and read the outcome.
   ''' </summary>
   Public Class CompTransactionDAL
      Inherits GenericDALv2(Of CompTransaction)


      ''' <summary>
      ''' Returns the comp transactions linked to one parking transaction. conn_string goes straight
      ''' to GetListFromCommand, so the empty default leaves the choice of connection to the base.
      ''' Exceptions are logged and swallowed, so callers get Nothing instead of an error and must
      ''' check for it.
      ''' </summary>
      Public Function RetrieveCompTransactionByParkingTransID(ParkingTransID As Integer,
                                        Optional ByVal conn_string As String = "") As List(Of CompTransaction)
         Dim Cmd As SqlClient.SqlCommand

         Try
            Cmd = New SqlClient.SqlCommand("prk.RetrieveComp_transaction")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.Int)).Value =
                                                                                                ParkingTransID
            ' RetrieveType 1 makes the shared procedure filter on @ParkingTransID; the ticket
            ' lookup below sends 2 with @TicketNumber instead.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1


            Return GetListFromCommand(Cmd, conn_string)

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveCompTransactionByParkingTransID"),
                       ex)
            Return Nothing
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try

      End Function

      ''' <summary>
      ''' Runs the same lookup on a SqlConnection the caller supplies. When conn is Nothing, the
      ''' command has no connection and GetListFromCommand is called without a connection string.
      ''' </summary>
      Public Function RetrieveCompTransactionByParkingTransIDUsingConn(ParkingTransID As Integer,
                                        Optional ByVal conn As SqlConnection = Nothing) As List(Of CompTransaction)
         Dim Cmd As SqlClient.SqlCommand

         Try
            Cmd = New SqlClient.SqlCommand("prk.RetrieveComp_transaction")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.Int)).Value =
                                                                                                ParkingTransID
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 1

            If conn IsNot Nothing Then
               Cmd.Connection = conn
            End If
            Return GetListFromCommand(Cmd)

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveCompTransactionByParkingTransIDUsingConn"),
                       ex)
            Return Nothing
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try

      End Function

      Public Function RetrieveCompTransactionByTicketNumber(ByVal TicketNumber As String, Optional ConnectionString As String = "") As List(Of CompTransaction)
         Dim Cmd As SqlClient.SqlCommand

         Try
            Cmd = New SqlClient.SqlCommand("prk.RetrieveComp_transaction")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = TicketNumber
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RetrieveType", SqlDbType.Int)).Value = 2
            If String.IsNullOrEmpty(ConnectionString) = False Then
               Cmd.Connection = New SqlClient.SqlConnection(ConnectionString)
            End If
            Return GetListFromCommand(Cmd)

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveCompTransactionByTicketNumber"), ex)
            Return Nothing
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try

      End Function

      Public Function AddUpdateOrDeleteCompTransaction(ByRef CompTransaction As CompTransaction,
                                                       ByVal Action As Integer,
                                                       ByVal AUI As AuthenticatedUserInformation,
                                                       Optional conn As SqlClient.SqlConnection = Nothing,
                                                       Optional ConnectionString As String = "") As Boolean

         Dim Cmd As SqlClient.SqlCommand
         Dim ErrNumber As Int32
         Dim DS As DataSet


         Try
            Cmd = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteCompTransaction")
            Cmd.CommandType = CommandType.StoredProcedure
            ' A supplied connection takes priority; a new one is built from ConnectionString only
            ' when conn is Nothing.
            If conn Is Nothing Then
               conn = New SqlClient.SqlConnection(ConnectionString)
            End If
            Cmd.Connection = conn

            If Action = 3 Or Action = 2 Then ' Update or Delete
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.Int)).Value =
                  CompTransaction.TransactionID
            End If
            ' Adds (1) and updates (2) send the full row data; a delete sends only the key, the
            ' action and the output parameters.
            If Not (Action = 3) Then ' Delete
               _log.Info(String.Format("AddUpdateOrDeleteCompTransaction AUI.UserID = {0}", AUI.UserID))

               Cmd.Parameters.Add(New SqlClient.SqlParameter("@UserID", SqlDbType.Int)).Value = AUI.UserID

               Cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Money)).Value =
                   CompTransaction.Amount
               _log.Info(String.Format("AddUpdateOrDeleteCompTransaction StatusCode = {0}", CompTransaction.StatusCode))

               Cmd.Parameters.Add(New SqlClient.SqlParameter("@StatusCode", SqlDbType.Char)).Value = CompTransaction.StatusCode
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionDateTime", SqlDbType.DateTime)).Value =
                 CompTransaction.TransactionDateTime

               ' ParkingTransID is bound as NVarChar here, while the lookup methods send it as
               ' Int.
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.NVarChar)).Value = CompTransaction.ParkingTransID
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = CompTransaction.TicketNumber

               Cmd.Parameters.Add(New SqlClient.SqlParameter("@LocationID", SqlDbType.Int)).Value = CompTransaction.LocationID

               Cmd.Parameters.Add(New SqlClient.SqlParameter("@PlayerCard", SqlDbType.NVarChar)).Value =
                  CompTransaction.PlayerCard
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@ReferenceNumber", SqlDbType.NVarChar)).Value =
                  CompTransaction.ReferenceNumber
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@RateID", SqlDbType.NVarChar)).Value = CompTransaction.RateID
            End If
            ' @Action is sent for every action; the two output parameters are read back after
            ' execution.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' When AUI has no username, @Username is left off the command entirely.
            If String.IsNullOrEmpty(AUI.Username) = False Then
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
            End If
            ' The first table holds an error row (ErrorNumber, ErrorSeverity, ErrorState,
            ' ErrorProcedure, ErrorLine, ErrorMessage); output parameter values are read only
            ' after this call returns.
            DS = GetDataSetFromCommand(Cmd)

            If Not (DS Is Nothing) Then
               If DS.Tables.Count > 0 Then
                  If DS.Tables(0).Rows.Count > 0 Then

                     'No exceptions
                     ErrNumber = CInt(DS.Tables(0).Rows(0)("ErrorNumber"))
                     If ErrNumber = 0 Then
                        If Cmd.Parameters.Contains("@RowCount") Then

                           ' A row count of 0 together with ErrorNumber 0 is logged as a warning
                           ' and reported as False.
                           If CInt(Cmd.Parameters("@RowCount").Value) > 0 Then 'Rows got inserted without any error
                              'Retreive and assign new Identity value if needed 
                              If Action = 1 Then 'Add case
                                 'Retrieve ID just inserted.
                                 If Cmd.Parameters.Contains("@Identity") Then
                                    ' Only an add takes the new key, and ByRef lets it reach the
                                    ' caller's variable; updates and deletes keep the
                                    ' TransactionID that was passed in.
                                    CompTransaction.TransactionID = CInt(Cmd.Parameters("@Identity").Value)
                                 End If
                              End If
                              Return True
                           Else 'No Rows got inserted.
                              _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                              Return False
                           End If
                        End If
                     Else 'Manage exception
                        ' Puts every column of the error row into one log line; CStr on a DBNull
                        ' column would throw, and the Catch below would rethrow it.
                        _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                  "AddUpdateOrDeleteCompTransaction",
                                  CStr(DS.Tables(0).Rows(0)("ErrorNumber")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorSeverity")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorState")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorProcedure")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorLine")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorMessage"))))
                        Return False
                     End If
                  Else 'Error   DS.Tables(0).Rows.Count=0, expecting > 0 
                     _log.Error(String.Format("An error ocurred on method {0}, CompTransactionDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                               "AddUpdateOrDeleteCompTransaction"))
                     Return False
                  End If
               Else 'Error   DS.Tables=0, expecting > 0 
                  _log.Error(String.Format("An error ocurred on method {0}, CompTransactionDAL. DS.Tables = 0, expecting > 0 ",
                            "AddUpdateOrDeleteCompTransaction"))
                  Return False
               End If
            Else 'DS =Nothing
               _log.Error(String.Format("An error ocurred on method {0}, CompTransactionDAL. DS variable is nothing",
                         "AddUpdateOrDeleteCompTransaction"))
               Return False
            End If

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, CompTransactionDAL.",
                                     "AddUpdateOrDeleteCompTransaction"),
                       ex)
            ' Unlike the lookups, write failures reach the caller after logging.
            Throw
         Finally
            'Close Connection
            If Not Cmd Is Nothing Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
            If DS IsNot Nothing Then
               DS.Dispose()
               DS = Nothing
            End If
         End Try

      End Function

      ''' <summary>
      ''' Writes each tax line of a comp transaction by calling prk.UpdateCompTaxAmount once per
      ''' list item, reusing one command. A call succeeds only when it returns the string "1"; any
      ''' other result marks failure, but the loop still handles the remaining taxes. An empty list
      ''' makes no calls and returns True. Example: three taxes returning "1", "0", "1" run all
      ''' three calls and return False.
      ''' </summary>
      Public Function UpdateCompTaxes(lTransactionID As Long,
                                      Taxes As List(Of TicketTaxesInformation),
                                      Optional ConnectionString As String = "") As Boolean

         Dim ErrFlag As Boolean = False
         Dim Cmd As SqlClient.SqlCommand

         Try

            Cmd = New SqlClient.SqlCommand("prk.UpdateCompTaxAmount")
            Cmd.CommandType = CommandType.StoredProcedure
            If String.IsNullOrEmpty(ConnectionString) = False Then
               Cmd.Connection = New SqlClient.SqlConnection(ConnectionString)
            End If
            For Index As Integer = 0 To Taxes.Count - 1
               ' Clearing the parameters on each pass stops the previous tax's parameters from
               ' piling up on the reused command.
               Cmd.Parameters.Clear()
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.BigInt)).Value = lTransactionID
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TaxID", SqlDbType.Int)).Value = Taxes.Item(Index).TaxID
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@Amount", SqlDbType.Money)).Value = Taxes.Item(Index).Amount
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@ApplyOrder", SqlDbType.Int)).Value = Taxes.Item(Index).ApplyOrder
               If GetValueFromCommand(Cmd) <> "1" Then
                  ErrFlag = True
               End If
            Next

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, CompTransactionDAL.", "UpdateCompTaxes"), ex)
            ' Exceptions are logged and rethrown; any tax calls made before the failure have
            ' already run.
            Throw
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try

         Return Not ErrFlag

      End Function

      ''' <summary>
      ''' Returns the prepaid comp amount for a ticket as of PaidDateTime, or 0 when the procedure
      ''' returns nothing. ConnectionString wins when both connection arguments are given; Conn is
      ''' attached only when the string is empty. Exceptions are logged and rethrown, including
      ''' those from a non-numeric config value or result.
      ''' </summary>
      Public Function GetPrepaidCompAmount(TicketNumber As String, PaidDateTime As Date,
                                           Optional ConnectionString As String = "",
                                           Optional Conn As SqlClient.SqlConnection = Nothing) As Decimal

         Dim PrepaidCompAmount As String
         Dim rtn As Decimal = 0
         Dim Cmd As SqlCommand = Nothing

         Try
            Cmd = New SqlClient.SqlCommand("prk.GetPrepaidCompAmount")
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.Parameters.Clear()
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))
            ' The time is sent as text in a fixed 24-hour format using the invariant culture, so
            ' the local culture cannot change its separators or hour style.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@PaidDateTime", SqlDbType.NVarChar)).Value =
              PaidDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' PropertyID is read from configuration on every call and defaults to "1"; only values
            ' above 1 add @PropertyID, so property 1 sends no such parameter.
            _PropertyID = CInt(CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1"))
            If _PropertyID > 1 Then
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            If Not String.IsNullOrEmpty(ConnectionString) Then
               PrepaidCompAmount = GetValueFromCommand(Cmd, ConnectionString)
            Else
               If Conn IsNot Nothing Then
                  Cmd.Connection = Conn
               End If
               PrepaidCompAmount = GetValueFromCommand(Cmd)
            End If
            ' VB string comparison treats Nothing as equal to an empty string, so either result
            ' gives 0; any other result, such as "12.50", converts to 12.5 using the current
            ' culture.
            If PrepaidCompAmount <> String.Empty Then
               rtn = Convert.ToDecimal(PrepaidCompAmount)
            Else
               rtn = 0
            End If

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "GetPrepaidCompAmount"), ex)
            Throw
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try

         Return rtn

      End Function

   End Class

End Namespace
