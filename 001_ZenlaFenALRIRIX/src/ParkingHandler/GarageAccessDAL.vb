' Reads and writes garage access records (device, employee number, ticket number, access time,
' success flag and message) through prk stored procedures run by the inherited GenericDALv2
' helpers. Both methods read PropertyID from configuration each time and send it only when it is
' above 1. Both log and rethrow exceptions rather than returning Nothing. The write method takes a
' plain user name and follows the Action 1/2/3 pattern, judging success from the error row and
' @RowCount and writing @Identity back on an add.
Imports CommonUtilities
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler

   Public Class GarageAccessDAL
      Inherits GenericDALv2(Of GarageAccess)

      Public Function RetrieveGarageAccess(Optional ByVal GarageAccessID As Integer = -1,
                                           Optional ByVal DeviceID As Integer = -1) As List(Of GarageAccess)

         Dim Cmd As SqlClient.SqlCommand
         Dim rtn As New List(Of GarageAccess)

         Try
            Cmd = New SqlClient.SqlCommand("prk.RetrieveGarageAccess")
            Cmd.CommandType = CommandType.StoredProcedure

            If GarageAccessID <> -1 Then
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@GarageAccessID", SqlDbType.BigInt)).Value = GarageAccessID
            End If
            If DeviceID <> -1 Then
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@DeviceID", SqlDbType.Int)).Value = DeviceID
            End If
            ' Read from configuration on every call with a default of "1"; a non-numeric value
            ' makes CInt throw, and that exception is logged and rethrown.
            _PropertyID = CInt(CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1"))
            If _PropertyID > 1 Then
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            rtn = GetListFromCommand(Cmd)

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveGarageAccess"), ex)
            rtn = Nothing
            ' The caller receives the exception, so rtn is not returned on this path.
            Throw
         Finally
            If Not (Cmd Is Nothing) Then
               Cmd.Dispose()
            End If
            Cmd = Nothing
         End Try
         Return rtn

      End Function

      Public Function AddUpdateOrDeleteGarageAccess(ByRef GarageAccess As GarageAccess,
                                                    ByVal Action As Integer,
                                                    ByVal UserName As String) As Boolean

         Dim Cmd As SqlClient.SqlCommand
         Dim ErrNumber As Int32
         Dim DS As DataSet

         Try
            Cmd = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteGarageAccess")
            Cmd.CommandType = CommandType.StoredProcedure
            ' @GarageAccessID is sent for every action, adds included, carrying whatever value the
            ' object holds.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@GarageAccessID", SqlDbType.Int)).Value =
                                                                                     GarageAccess.GarageAccessID

            If Not (Action = 3) Then
               ' A DeviceID of zero and a time of Date.MinValue count as unset, so those
               ' parameters are left off instead of being sent.
               If GarageAccess.DeviceID <> 0 Then
                  Cmd.Parameters.Add(New SqlClient.SqlParameter("@DeviceID", SqlDbType.Int)).Value =
                     GarageAccess.DeviceID
               End If
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeNumber", SqlDbType.NVarChar)).Value =
                     GarageAccess.EmployeeNumber
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value =
                     GarageAccess.TicketNumber
               If GarageAccess.GarageAccessDateTime <> Date.MinValue Then
                  Cmd.Parameters.Add(New SqlClient.SqlParameter("@GarageAccessDateTime", SqlDbType.DateTime)).Value =
                     GarageAccess.GarageAccessDateTime
               End If
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@IsSuccess", SqlDbType.Bit)).Value =
                     GarageAccess.IsSuccess
               Cmd.Parameters.Add(New SqlClient.SqlParameter("@Message", SqlDbType.NVarChar)).Value =
                     GarageAccess.Message
               ' PropertyID is attached only for adds and updates, and only when it is configured
               ' above 1.
               _PropertyID = CInt(CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1"))
               If _PropertyID > 1 Then
                  Cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
               End If
            End If
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' @UserName is sent for every action, whatever its value.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            DS = GetDataSetFromCommand(Cmd)

            If Not (DS Is Nothing) Then
               If DS.Tables.Count > 0 Then
                  If DS.Tables(0).Rows.Count > 0 Then

                     ' The first row of the first table holds ErrorNumber, where 0 means the
                     ' procedure reported no error.
                     ErrNumber = CInt(DS.Tables(0).Rows(0)("ErrorNumber"))
                     If ErrNumber = 0 Then
                        If Cmd.Parameters.Contains("@RowCount") Then

                           ' A row count of zero with no reported error is logged as a warning and
                           ' returns False.
                           If CInt(Cmd.Parameters("@RowCount").Value) > 0 Then 'Rows got inserted without any error
                              'Retreive and assign new Identity value if needed 
                              If Action = 1 Then 'Add case
                                 If Cmd.Parameters.Contains("@Identity") Then
                                    GarageAccess.GarageAccessID = CInt(Cmd.Parameters("@Identity").Value)
                                 End If
                              End If
                              Return True
                           Else 'No Rows got inserted.
                              _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                              Return False
                           End If
                        End If
                     Else 'Manage exception
                        ' Puts all the error-row columns into one log line before returning False.
                        _log.Error(String.Format("An error ocurred on method {0}, GarageAccessDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                  "AddUpdateOrDeleteGarageAccess",
                                  CStr(DS.Tables(0).Rows(0)("ErrorNumber")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorSeverity")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorState")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorProcedure")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorLine")),
                                  CStr(DS.Tables(0).Rows(0)("ErrorMessage"))))
                        Return False
                     End If
                  Else 'Error   DS.Tables(0).Rows.Count=0, expecting > 0 
                     _log.Error(String.Format("An error ocurred on method {0}, GarageAccessDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                               "AddUpdateOrDeleteGarageAccess"))
                     Return False
                  End If
               Else 'Error   DS.Tables=0, expecting > 0 
                  _log.Error(String.Format("An error ocurred on method {0}, GarageAccessDAL. DS.Tables = 0, expecting > 0 ",
                            "AddUpdateOrDeleteGarageAccess"))
                  Return False
               End If
            Else 'DS =Nothing
               _log.Error(String.Format("An error ocurred on method {0}, GarageAccessDAL. DS variable is nothing",
                         "AddUpdateOrDeleteGarageAccess"))
               Return False
            End If

         Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, GarageAccessDAL.",
                                     "AddUpdateOrDeleteGarageAccess"),
                       ex)
            ' Exceptions reach the caller after logging.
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
