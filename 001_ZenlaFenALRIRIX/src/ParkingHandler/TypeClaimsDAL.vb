' Reads and maintains type-claim records through stored procedures in the syst schema, using the
' GenericDALv2 helpers to run commands and map rows to TypeClaim objects. Both the reader and the
' writer log and then rethrow exceptions, so failures reach the caller as exceptions rather than
' as Nothing or False. Neither method sends a PropertyID. The writer reads the procedure's
' ErrorNumber row and @RowCount output to decide success, and after an insert it copies the new
' key into the TypeClaim it was given.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class TypeClaimsDAL
    Inherits GenericDALv2(Of TypeClaim)

    ''' <summary>
    ''' Retrieve all or specific TypeClaims defined by TypeClaimID
    ''' </summary>
    ''' <param name="TypeClaimID">[Option] If not provided or -1, return all type claims</param>
    ''' <returns>List of TypeClaims class objects</returns>
    Public Function RetrieveTypeClaims(Optional TypeClaimID As Integer = -1) As List(Of TypeClaim)
        Dim oList As List(Of TypeClaim)
        Dim sp As SqlCommand
        Try
            sp = New SqlCommand("syst.RetrieveTypeClaims")
            sp.CommandType = CommandType.StoredProcedure
            ' Only -1 means no filter; every other value is sent. For example, TypeClaimID 0 sends
            ' @TypeClaimID = 0 rather than asking for all records.
            If TypeClaimID <> -1 Then
                sp.Parameters.Add(New SqlParameter("@TypeClaimID", SqlDbType.Int)).Value = TypeClaimID
            End If
            oList = GetListFromCommand(sp)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetreiveTypeClaims"), ex)
            ' Throw follows at once, so this Nothing never reaches the caller. The exception does.
            oList = Nothing
            Throw
        Finally
            ' The command is disposed on both the normal and the rethrow path.
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
        End Try
        Return oList
    End Function


    ''' <summary>
    ''' Insert, update or delete a record from the TypeClaims table
    ''' </summary>
    ''' <param name="TypeClaim">TypeClaim</param>
    ''' <param name="Action">Insert, Update or Delete (1,2,3)</param>
    ''' <returns>Boolean True or false if error</returns>
    Public Function AddUpdateOrDeleteTypeClaim(ByRef TypeClaim As TypeClaim,
                                               ByVal Action As Integer,
                                               ByVal UserName As String) As Boolean
        ' Success requires ErrorNumber 0 and a positive @RowCount. There is no ErrorID parameter,
        ' so every non-zero ErrorNumber is logged and returns False, with no special case for any
        ' number. Exceptions are logged and rethrown.
        Dim bSuccess As Boolean
        Dim ErrNum As Integer
        Dim sp As SqlCommand
        Dim ds As DataSet
        Try
            sp = New SqlCommand("syst.AddUpdateOrDeleteTypeClaims")
            sp.CommandType = CommandType.StoredProcedure

            sp.Parameters.Add(New SqlParameter("@TypeClaimID", SqlDbType.Int)).Value = TypeClaim.TypeClaimID

            ' For Delete, only the key, Action, UserName and the outputs are sent. On insert or
            ' update, a null or empty description leaves @TypeClaimDesc absent rather than sending
            ' an empty string.
            If Action <> enumAction.Delete Then
                If Not String.IsNullOrEmpty(TypeClaim.TypeClaimDesc) Then
                    sp.Parameters.Add(New SqlParameter("@TypeClaimDesc", SqlDbType.NVarChar)).Value = TypeClaim.TypeClaimDesc
                End If
            End If

            sp.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action

            ' RowCount = 0 (no rows affected), RowCount = 1 (insert/update/delete ok),
            ' RowCount > 1 (most probably, an undesired update/detele in multiple rows)
            sp.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' The output values are read after GetDataSetFromCommand has consumed the results,
            ' which is when SqlClient makes them available.
            sp.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            sp.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = GetDataSetFromCommand(sp)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' The first row of the first table holds the procedure's error status. A
                        ' missing column throws into the Catch, which rethrows.
                        ErrNum = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If ErrNum = 0 Then
                            If sp.Parameters.Contains("@RowCount") Then
                                ' Example: Action Add, ErrorNumber 0, @RowCount 1 and @Identity 7
                                ' set TypeClaim.TypeClaimID to 7 and return True. @RowCount 0
                                ' returns False with only a warning, and the ID is unchanged.
                                If CInt(sp.Parameters("@RowCount").Value) > 0 Then
                                    bSuccess = True
                                    'obtain the out param called @identity 
                                    If Action = enumAction.Add Then
                                        If sp.Parameters.Contains("@Identity") Then
                                            TypeClaim.TypeClaimID = CInt(sp.Parameters("@Identity").Value)
                                        End If
                                    End If

                                Else
                                    bSuccess = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            ' Every non-zero ErrorNumber lands here and is logged with the row's
                            ' severity, state, procedure, line and message.
                            bSuccess = False
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteTax",
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorState")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        ' This and the next two branches cover an empty table, no tables, or no
                        ' DataSet. Each logs and returns False without throwing.
                        bSuccess = False
                        _log.Error(String.Format("An error ocurred on method {0}, TypeClaimsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                         "AddUpdateOrDeleteTypeClaim"))
                    End If
                Else
                    bSuccess = False
                    _log.Error(String.Format("An error ocurred on method {0}, TypeClaimsDAL. DS.Tables = 0, expecting > 0 ",
                                                        "AddUpdateOrDeleteTypeClaim"))
                End If
            Else
                bSuccess = False
                _log.Error(String.Format("An error ocurred on method {0}, TypeClaimsDAL. DS variable is nothing",
                                                 "AddUpdateOrDeleteTypeClaim"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, TypeClaimsDAL.",
                                     "AddUpdateOrDeleteTypeClaim"), ex)
            bSuccess = False
            ' Rethrowing after logging makes the False above unreachable for the caller in this
            ' path.
            Throw
        Finally
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
            ' The DataSet is released on every path, including the rethrow.
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return bSuccess
    End Function

End Class

End Namespace
