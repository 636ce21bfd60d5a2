' Stores and reads the email receipt text kept for a parking transaction through two stored
' procedures, using the inherited command helpers and disposing each command in a Finally block.
' The read path turns any error into an empty string. The write path rethrows exceptions and
' returns False for failures the procedure reports in its status row or through a zero row count.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects.ValetHandler

Namespace ValetHandler
    Public Class ParkingEmailReceiptsDAL
        Inherits GenericDALv2(Of ParkingMovement)
        ''' <summary>
        ''' Returns the single value produced by val.RetrieveParkingEmailReceipt for the
        ''' transaction, as a string. Exceptions are logged and turned into String.Empty, so callers
        ''' see the same result for a failed read as for an empty receipt.
        ''' </summary>
        Public Function RetrievParkingEmailReceiptByParkingTransID(ByVal ParkingTransID As Integer) As String
            Dim retVal As String
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.RetrieveParkingEmailReceipt")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.NVarChar)).Value = ParkingTransID
                retVal = GetValueFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrievParkingEmailReceiptByParkingTransID"), ex)
                retVal = String.Empty
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            Return retVal
        End Function

        Public Function AddParkingEMailReceipt(ByVal ParkingTransID As Long, ByVal EmailBody As String) As Boolean
            Dim blnResult As Boolean
            Dim ErrorNumber As Integer
            Dim SqlCmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Try

                SqlCmd = New SqlCommand("val.AddParkingEmailReceipts")
                SqlCmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID
                SqlCmd.Parameters.Add(New SqlParameter("@EmailBody", SqlDbType.NVarChar)).Value = EmailBody
                SqlCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                SqlCmd.CommandType = CommandType.StoredProcedure
                DS = GetDataSetFromCommand(SqlCmd)
                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The procedure returns a status row first; a non-zero ErrorNumber has
                            ' its details logged and the method returns False.
                            ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If SqlCmd.Parameters.Contains("@RowCount") Then
                                    ' A DBNull row count makes CInt throw, and that exception is
                                    ' logged and rethrown by the Catch block.
                                    If CInt(SqlCmd.Parameters("@RowCount").Value) > 0 Then
                                        blnResult = True
                                    Else
                                        blnResult = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                blnResult = False
                                _log.Error(String.Format("An error ocurred on method {0}, ParkingEmailReceiptsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                        "AddParkingLog", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")),
                                        CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")),
                                        CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            blnResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, ParkingEmailReceiptsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                "AddParkingLog"))
                        End If
                    Else
                        blnResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, ParkingEmailReceiptsDAL. DS.Tables = 0, expecting > 0 ",
                            "AddParkingLog"))
                    End If
                Else
                    blnResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingEmailReceiptsDAL. DS variable is nothing",
                                                "AddParkingLog"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingEmailReceiptsDAL.", "AddParkingEMailReceipt"), ex)
                blnResult = False
                ' Rethrown after logging, so database and conversion errors reach the caller as
                ' exceptions rather than as False.
                Throw
            Finally
                If SqlCmd IsNot Nothing Then SqlCmd.Dispose()
                SqlCmd = Nothing
                If DS IsNot Nothing Then DS.Dispose()
                DS = Nothing
            End Try
            Return blnResult
        End Function
    End Class
End Namespace
