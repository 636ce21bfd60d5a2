' Reads and maintains player interest records through the prk.RetrievePlayerInterest and
' prk.AddUpdateOrDeletePlayerInterest stored procedures. Both methods build a stored-procedure
' command, add the configured PropertyID only when it is above 1, and pass the command to an
' inherited GetListFromCommand or GetDataSetFromCommand call with no connection attached here. The
' write follows the same status-row protocol as the player card writes: ErrorNumber 0 with
' @RowCount above 0 means success, and on an add @Identity supplies the new key. Both methods log
' and rethrow exceptions.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Namespace ParkingHandler
''' <summary>
''' Typed over PlayerInterest, so the inherited list call returns List(Of PlayerInterest) directly.
''' </summary>
Public Class PlayerInterestDAL
    Inherits GenericDALv2(Of PlayerInterest)

#Region "Methods"
    ''' <summary>
    ''' Retrieves player interest information, optionally for the provided player interest id.
    ''' </summary>
    Public Function RetrievePlayerInterest(Optional PlayerInterestID As Integer = -1) As List(Of PlayerInterest)
        ' Passing no ID, or -1, leaves @PlayerInterestID off the call; any other value is sent as
        ' the filter. The result starts as an empty list and is replaced by the base call's list.
        ' On an exception it is set to Nothing and then rethrown, so callers see the exception,
        ' never that Nothing.
        Dim cmdPlayerInterest As SqlCommand
        RetrievePlayerInterest = New List(Of PlayerInterest)


        Try
            cmdPlayerInterest = New SqlCommand("prk.RetrievePlayerInterest")
            cmdPlayerInterest.CommandType = CommandType.StoredProcedure
            If PlayerInterestID <> -1 Then
                cmdPlayerInterest.Parameters.Add(New SqlParameter("@PlayerInterestID", SqlDbType.Int)).Value = PlayerInterestID
            End If

            ' Read from configuration on each call; with the default "1" no @PropertyID is sent.
            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                cmdPlayerInterest.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            RetrievePlayerInterest = MyBase.GetListFromCommand(cmdPlayerInterest)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayerInterest"), ex)
            RetrievePlayerInterest = Nothing
            Throw
        Finally
            If cmdPlayerInterest IsNot Nothing Then
                cmdPlayerInterest.Dispose()
            End If
            cmdPlayerInterest = Nothing

        End Try

    End Function

    '' [prk].[AddUpdateOrDeletePlayerInterest]
    Public Function AddUpdateOrDeletePlayerInterest(ByRef PlayerInterest As PlayerInterest, ByVal Action As Integer, ByVal UserName As String) As Boolean
        ' Adds, updates or deletes one interest. PlayerInterest is ByRef, and on a successful add
        ' its PlayerInterestID is overwritten with the @Identity output. Any outcome other than
        ' ErrorNumber 0 with @RowCount above 0 returns False after logging.
        Dim cmdDiscount As SqlCommand
        Dim ErrorNumber As Integer
        Dim ds As DataSet
        Try
            cmdDiscount = New SqlCommand("prk.AddUpdateOrDeletePlayerInterest")
            cmdDiscount.CommandType = CommandType.StoredProcedure
            ' The ID is sent for every action, including adds, where it carries whatever value the
            ' object already holds.
            cmdDiscount.Parameters.Add(New SqlParameter("@PlayerInterestID", SqlDbType.Int)).Value = PlayerInterest.PlayerInterestID
            ' A delete sends only the ID, the action, the outputs and the user name; PropertyID is
            ' likewise added only for adds and updates.
            If Not Action = BaseObject.ActionType.DeleteValue Then
                cmdDiscount.Parameters.Add(New SqlParameter("@InterestNumber", SqlDbType.NVarChar)).Value = PlayerInterest.InterestNumber
                cmdDiscount.Parameters.Add(New SqlParameter("@Description", SqlDbType.NVarChar)).Value = PlayerInterest.PlayerInterestDesc
                cmdDiscount.Parameters.Add(New SqlParameter("@TransientRateID", SqlDbType.Int)).Value = PlayerInterest.TransientRateID
                cmdDiscount.Parameters.Add(New SqlParameter("@OvernightRateID", SqlDbType.Int)).Value = PlayerInterest.OvernightRateID
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmdDiscount.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If
            cmdDiscount.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmdDiscount.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmdDiscount.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' UserName is sent for every action, unlike the card write, which skips an empty name.
            cmdDiscount.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            ds = MyBase.GetDataSetFromCommand(cmdDiscount)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ErrorNumber = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                        If ErrorNumber = 0 Then 'No error
                            If cmdDiscount.Parameters.Contains("@RowCount") Then
                                If (CInt(cmdDiscount.Parameters("@RowCount").Value) > 0) Then
                                    'Everything went well, update PlayerInterest and return true
                                    AddUpdateOrDeletePlayerInterest = True
                                    If Action = BaseObject.ActionType.AddValue Then
                                        If cmdDiscount.Parameters.Contains("@Identity") Then
                                            PlayerInterest.PlayerInterestID = CInt(cmdDiscount.Parameters("@Identity").Value)
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeletePlayerInterest = False
                                    ' Zero affected rows with no error still returns False, logged
                                    ' only as a warning.
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else 'Error
                            AddUpdateOrDeletePlayerInterest = False
                            _log.Error(String.Format("An error ocurred on method {0}, PlayerInterestDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeletePlayerInterest", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                        End If
                    Else
                        AddUpdateOrDeletePlayerInterest = False
                        _log.Error(String.Format("An error ocurred on method {0}, PlayerInterestDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeletePlayerInterest"))
                    End If
                Else
                    AddUpdateOrDeletePlayerInterest = False
                    _log.Error(String.Format("An error ocurred on method {0}, PlayerInterestDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeletePlayerInterest"))
                End If
            Else
                AddUpdateOrDeletePlayerInterest = False
                _log.Error(String.Format("An error ocurred on method {0}, PlayerInterestDAL. DS variable is nothing", "AddUpdateOrDeletePlayerInterest"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, PlayerInterestDAL.", "AddUpdateOrDeletePlayerInterest"), ex)
            AddUpdateOrDeletePlayerInterest = False
            ' Rethrown after logging, so callers receive the exception, not the False set just
            ' above.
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

#End Region

End Class
End Namespace
