' Stores and fetches credit card response records, each holding a transaction ID and response XML,
' through prk stored procedures run by the inherited GenericDALv2 helpers. Both lookups share
' prk.RetrieveCreditCard_Response and return only the first mapped row, turning any failure into a
' logged Nothing. The write method follows an Action 1/2/3 pattern: it judges success from the
' first result row's ErrorNumber and the @RowCount output, and on an add copies @Identity into
' ResponseID.
Imports CommonUtilities
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler

   Public Class CreditCardResponseDAL
      Inherits GenericDALv2(Of CreditCardResponse)

      ''' <summary>
      ''' Fetches a single response by its ID. Indexing the list with (0) throws when the list is
      ''' empty or Nothing, so a missing record comes back as Nothing after logging, the same as a
      ''' database error.
      ''' </summary>
      Public Function RetrieveCreditCardResponseByResponseID(ResponseID As Integer,
                                        Optional ByVal conn_string As String = "") _
        As CreditCardResponse
         Dim Cmd As SqlClient.SqlCommand

         Try
            Cmd = New SqlClient.SqlCommand("prk.RetrieveCreditCard_Response")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@ResponseID", SqlDbType.Int)).Value =
                                                                                                ResponseID


            Return GetListFromCommand(Cmd, conn_string)(0)

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveCreditCardResponsebyResponseID"),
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
      ''' Fetches the first response for a transaction. The Integer ID is bound as NVarChar, and
      ''' because no connection string is passed, the base helper chooses the connection. Failures
      ''' are logged and return Nothing.
      ''' </summary>
      Public Function RetrieveCreditCardResponseByTransactionID(ByVal TransactionID As Integer) As CreditCardResponse
         Dim Cmd As SqlClient.SqlCommand

         Try
            Cmd = New SqlClient.SqlCommand("prk.RetrieveCreditCard_Response")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.NVarChar)).Value =
                                                                                                    TransactionID


            Return GetListFromCommand(Cmd)(0)

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveCreditCardResponseByTransactionID"),
                       ex)
            Return Nothing
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try

      End Function

      Public Function AddUpdateOrDeleteCreditCardResponse(ByVal CreditCardResponse As CreditCardResponse,
                                                       ByVal Action As Integer,
                                                       ByVal AUI As AuthenticatedUserInformation,
                                                       Optional conn As SqlClient.SqlConnection = Nothing,
                                                       Optional ConnectionString As String = "") As Boolean

         Dim Cmd As SqlClient.SqlCommand
         Dim ErrNumber As Int32
         Dim DS As DataSet


         Try
            Cmd = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteCreditCardResponse")
            Cmd.CommandType = CommandType.StoredProcedure
            ' A supplied conn takes precedence; ConnectionString is used only to build a
            ' connection when none is passed.
            If conn Is Nothing Then
               conn = New SqlClient.SqlConnection(ConnectionString)
            End If
            Cmd.Connection = conn

            If Action = 3 Or Action = 2 Then ' Update or Delete
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@ResponseID", SqlDbType.Int)).Value =
                  CreditCardResponse.ResponseID
            End If
            ' Only adds and updates send TransactionID and ResponseXML; a delete identifies its
            ' row by @ResponseID.
            If Not (Action = 3) Then ' Delete
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TransactionID", SqlDbType.Int)).Value =
                  CreditCardResponse.TransactionID
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@ResponseXML", SqlDbType.NVarChar)).Value =
                  CreditCardResponse.ResponseXML
            End If
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' Runs the procedure; its first table is the error row, and the output parameters are
            ' read from Cmd afterwards.
            DS = GetDataSetFromCommand(Cmd)

            If Not (DS Is Nothing) Then
               If DS.Tables.Count > 0 Then
                  If DS.Tables(0).Rows.Count > 0 Then

                     'No exceptions
                     ErrNumber = CInt(DS.Tables(0).Rows(0)("ErrorNumber"))
                     If ErrNumber = 0 Then
                        If Cmd.Parameters.Contains("@RowCount") Then

                           ' A row count of zero with no reported error is logged as a warning and
                           ' returns False.
                           If CInt(Cmd.Parameters("@RowCount").Value) > 0 Then 'Rows got inserted without any error
                              'Retreive and assign new Identity value if needed 
                              If Action = 1 Then 'Add case
                                 'Retrieve ID just inserted.
                                 If Cmd.Parameters.Contains("@Identity") Then
                                    ' Only an add reads @Identity; updates and deletes keep the
                                    ' ResponseID they were given.
                                    CreditCardResponse.ResponseID = CInt(Cmd.Parameters("@Identity").Value)
                                 End If
                              End If
                              Return True
                           Else 'No Rows got inserted.
                              _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                              Return False
                           End If
                        End If
                     Else 'Manage exception
                        ' Puts all six columns of the error row the procedure returned into one
                        ' log line.
                        _log.Error(String.Format("An error ocurred on method {0}, CreditCardResponseDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                  "AddUpdateOrDeleteCreditCardResponse",
                                  CStr(DS.Tables(0).Rows(0)("ErrorNumber")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorSeverity")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorState")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorProcedure")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorLine")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorMessage"))))
                        Return False
                     End If
                  Else 'Error   DS.Tables(0).Rows.Count=0, expecting > 0 
                     _log.Error(String.Format("An error ocurred on method {0}, CreditCardResponseDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                               "AddUpdateOrDeleteCreditCardTransaction"))
                     Return False
                  End If
               Else 'Error   DS.Tables=0, expecting > 0 
                  _log.Error(String.Format("An error ocurred on method {0}, CreditCardResponseDAL. DS.Tables = 0, expecting > 0 ",
                            "AddUpdateOrDeleteCreditCardTransaction"))
                  Return False
               End If
            Else 'DS =Nothing
               _log.Error(String.Format("An error ocurred on method {0}, CreditCardResponseDAL. DS variable is nothing",
                         "AddUpdateOrDeleteCreditCardTransaction"))
               Return False
            End If

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, CreditCardResponseDAL.",
                                     "AddUpdateOrDeleteCreditCardResponse"),
                       ex)
            ' Unlike the lookups above, write exceptions reach the caller after logging.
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

   End Class

End Namespace
