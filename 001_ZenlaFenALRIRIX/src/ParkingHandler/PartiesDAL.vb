' Reads and writes party records through stored procedures in the prk schema, on top of the
' GenericDALv2 base, whose helpers run each SqlCommand and map the results to Party objects. Each
' method builds a stored-procedure command and adds @PropertyID only when the configured
' PropertyID is above 1. It then passes the command to a base helper and disposes it in Finally.
' The three readers log any exception and return Nothing, so callers must test for Nothing rather
' than catch. The write method judges success from an ErrorNumber row plus the @RowCount output
' parameter, and after an insert it copies the new key back into the caller's Party.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Data.SqlClient

Namespace ParkingHandler
Public Class PartiesDAL
    Inherits GenericDALv2(Of Party)
    ''' <summary>
    ''' Returns one Party by key, or Nothing when the call throws. When ConnectionString is
    ''' non-empty, the command runs through the connection-string overload and conn is ignored, so
    ''' the connection string wins when both are supplied.
    ''' </summary>
    Public Function RetrieveParty(ByVal PartyID As Integer,
                 Optional ByVal ConnectionString As String = "",
                 Optional ByVal conn As SqlConnection = Nothing) As Party
        Dim oParty As Party
        Dim sp As SqlCommand
        Try
            sp = New SqlCommand("prk.RetrieveParties")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Clear()

            sp.Parameters.Add(New SqlParameter("@PartyID", SqlDbType.Int)).Value = PartyID

            ' The setting defaults to "1", and the comparison below is numeric. A value of "3"
            ' adds @PropertyID = 3, while "1" or a missing setting leaves the parameter off
            ' entirely. A non-numeric value throws a conversion exception, which lands in the
            ' Catch.
            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                sp.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            If Not String.IsNullOrEmpty(ConnectionString) Then
                oParty = GetItemFromCommand(Of Party)(sp, ConnectionString)
            Else
                ' The caller's connection is attached only when no connection string was given.
                ' With neither, the command goes to the base helper with no connection set.
                If Not conn Is Nothing Then sp.Connection = conn
                oParty = MyBase.GetItemFromCommand(Of Party)(sp)
            End If
        Catch ex As Exception
            ' The exception is logged, not rethrown, so the caller sees only the Nothing returned
            ' below.
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveParty"), ex)
            oParty = Nothing
        Finally
            ' Disposing the command does not close a connection the caller passed in through conn.
            ' That connection stays the caller's to manage.
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
        End Try
        Return oParty
    End Function

    Public Function RetrieveParties() As List(Of Party)
        Dim listParties As List(Of Party)
        Dim sp As SqlCommand
        Try
            sp = New SqlCommand("prk.RetrieveParties")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Clear()

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                sp.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            listParties = GetListFromCommand(Of Party)(sp)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveParties"), ex)
            listParties = Nothing
        Finally
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
        End Try
        Return listParties
    End Function

    Public Function RetrieveAvailableParties(ByVal PartyDateTime As Date) As List(Of Party)
        Dim listParties As List(Of Party)
        Dim sp As SqlCommand
        Try
            sp = New SqlCommand("prk.RetrieveAvailableParties")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Clear()

            sp.Parameters.Add(New SqlParameter("@PartyDateTime", PartyDateTime))

            _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
            If _PropertyID > 1 Then
                sp.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            listParties = GetListFromCommand(Of Party)(sp)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.",
                                     "RetrieveAvailableParties"), ex)
            listParties = Nothing
        Finally
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
        End Try
        Return listParties
    End Function

    Public Function AddUpdateOrDeleteParties(ByRef party As Party,
                                            ByVal Action As Integer,
                                            ByVal UserName As String,
                                            ByRef ErrorID As Integer) As Boolean
        Dim bSuccess As Boolean
        Dim ErrNum As Integer
        Dim sp As SqlCommand
        Dim ds As DataSet
        Try
            sp = New SqlCommand("prk.AddUpdateOrDeleteParties")
            sp.CommandType = CommandType.StoredProcedure

            sp.Parameters.Add(New SqlParameter("@PartyID", SqlDbType.Int)).Value = party.PartyID

            ' For Delete, only the key, Action, UserName and the two output parameters are sent.
            ' Description, size, rate, dates, notes, hosted amount and PropertyID are left off.
            If Action <> enumAction.Delete Then
                sp.Parameters.Add(New SqlParameter("@PartyDesc", SqlDbType.NVarChar)).Value = party.PartyDesc
                sp.Parameters.Add(New SqlParameter("@Size", SqlDbType.Int)).Value = party.Size
                sp.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = party.RateID
                sp.Parameters.Add(New SqlParameter("@StartDateTime", SqlDbType.NVarChar)).Value = party.StartDateTime
                sp.Parameters.Add(New SqlParameter("@EndDateTime", SqlDbType.NVarChar)).Value = party.EndDateTime
                sp.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar)).Value = party.Notes
                sp.Parameters.Add(New SqlParameter("@HostedAmount", SqlDbType.Money)).Value = party.HostedAmount

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    sp.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

            End If

            sp.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action

            ' RowCount = 0 (no rows affected), RowCount = 1 (insert/update/delete ok),
            ' RowCount > 1 (most probably, an undesired update/detele in multiple rows)
            sp.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' Both output values are read only after GetDataSetFromCommand returns. SqlClient
            ' fills output parameters only once the result sets have been consumed.
            sp.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            sp.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = GetDataSetFromCommand(sp)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' The first row of the first result table carries the procedure's error
                        ' status, and 0 means no error. A missing ErrorNumber column throws into
                        ' the Catch.
                        ErrNum = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If ErrNum = 0 Then
                            If sp.Parameters.Contains("@RowCount") Then
                                ' Example: ErrorNumber 0, @RowCount 1, Action Add and @Identity 42
                                ' set party.PartyID to 42 and return True. The same reply with
                                ' @RowCount 0 returns False and logs only a warning.
                                If CInt(sp.Parameters("@RowCount").Value) > 0 Then
                                    bSuccess = True
                                    'obtain the out param called @identity 
                                    If Action = enumAction.Add Then
                                        If sp.Parameters.Contains("@Identity") Then
                                            party.PartyID = CInt(sp.Parameters("@Identity").Value)
                                        End If
                                    End If

                                Else
                                    bSuccess = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        ElseIf ErrNum = 1030 Then '1030 = duplicated Code error
                            ' This case is not logged. The caller learns of it only through
                            ' ErrorID and the False result.
                            bSuccess = False
                            ErrorID = ErrNum
                        Else
                            bSuccess = False
                            ' Any other error number is logged together with the severity, state,
                            ' procedure, line and message columns of the same row. CStr on a
                            ' DBNull in one of those columns throws, which sends control to the
                            ' Catch.
                            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteParties",
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorState")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        ' This and the next two branches cover a table with no rows, no tables, or
                        ' no DataSet at all. Each returns False and logs, and none touches
                        ' ErrorID.
                        bSuccess = False
                        _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                         "AddUpdateOrDeleteParties",
                                                         "PartiesDAL"))
                    End If
                Else
                    bSuccess = False
                    _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables = 0, expecting > 0 ",
                                                        "AddUpdateOrDeleteParties",
                                                        "PartiesDAL"))
                End If
            Else
                bSuccess = False
                _log.Error(String.Format("An error ocurred on method {0}, , {1}. DS variable is nothing",
                                                 "AddUpdateOrDeleteParties",
                                                 "PartiesDAL"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, , {1}.",
                                     "AddUpdateOrDeleteParties",
                                     "PartiesDAL"), ex)
            bSuccess = False
            Throw
        Finally
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
            ' The DataSet is released on every path, including when the Catch rethrows.
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return bSuccess
    End Function
End Class
End Namespace
