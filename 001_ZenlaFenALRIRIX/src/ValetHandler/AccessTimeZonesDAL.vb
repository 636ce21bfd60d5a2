' Provides database access for access time zones and their weekly time ranges by calling stored
' procedures in the val schema through the inherited GetDataSetFromCommand and GetListFromCommand
' helpers. Each write method builds a stored-procedure command whose Action code (1 add, 2 update,
' 3 delete) chooses the operation, runs it, then reads a status row from the first result table
' and the @RowCount and @Identity output parameters to decide success. After an add it writes the
' new identity back into the caller's object. Each read method filters by ID unless given -1, and
' uses a caller-supplied connection string only when one is given.
Imports System.Data
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
    Public Class AccessTimeZonesDAL
        Inherits CommonUtilities.GenericDALv2(Of BRAMEVEX_Objects.AccessTimeZone)

        ''' <param name="Action">1=Add,2=Update,3=Delete</param>
        Public Function AddUpdateOrDeleteAccessTimeZones(ByRef AccessTimeZones As AccessTimeZone, ByVal Action As Integer) As Boolean
            ' Success needs a status row whose ErrorNumber is 0 and an @RowCount above 0; every
            ' other outcome logs and returns False, while exceptions are logged and rethrown
            ' rather than turned into False.
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand
            Dim ds As DataSet
            Try
                cmd = New SqlCommand("val.AddUpdateOrDeleteAccessTimeZones")
                cmd.CommandType = CommandType.StoredProcedure
                ' The ID is sent for every action, including add, where the procedure reports the
                ' new key through @Identity instead.
                cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneID", SqlDbType.Int)).Value = AccessTimeZones.AccessTimeZoneID
                ' For a delete (Action 3) only the ID, the action and the two output parameters
                ' reach the procedure; the name and time fields are left out.
                If Action <> 3 Then
                    cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneName", SqlDbType.NVarChar)).Value = AccessTimeZones.AccessTimeZoneName
                    cmd.Parameters.Add(New SqlParameter("@TimeStart", SqlDbType.NVarChar)).Value = AccessTimeZones.TimeStart
                    cmd.Parameters.Add(New SqlParameter("@TimeEnd", SqlDbType.NVarChar)).Value = AccessTimeZones.TimeEnd
                    cmd.Parameters.Add(New SqlParameter("@TimeEndNextDay", SqlDbType.Bit)).Value = AccessTimeZones.TimeEndNextDay

                End If
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Output parameters are filled only after execution and are read below once the
                ' status row shows no error.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ds = Me.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The status row's ErrorNumber is converted implicitly to Integer, so
                            ' a DBNull there raises an exception that the Catch block logs and
                            ' rethrows.
                            ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' A null @RowCount makes CInt throw, which ends in the Catch
                                    ' block. For example, a row count of 1 gives True, while 0
                                    ' gives a warning and False.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        AddUpdateOrDeleteAccessTimeZones = True
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                ' Only an add copies the new key back: an @Identity
                                                ' of 42 sets the caller's AccessTimeZoneID to 42,
                                                ' because the parameter is ByRef and the object is
                                                ' updated in place. Update and delete leave the ID
                                                ' as it was.
                                                AccessTimeZones.AccessTimeZoneID = cmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                ' The status row must also carry ErrorSeverity, ErrorState,
                                ' ErrorProcedure, ErrorLine and ErrorMessage; each is read with
                                ' CStr, so a null in any of them throws while the log message is
                                ' being built.
                                _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteAccessTimeZones", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                                Return False
                            End If

                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteAccessTimeZones"))
                            Return False
                        End If

                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteAccessTimeZones"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. DS variable is nothing", "AddUpdateOrDeleteAccessTimeZones"))
                    Return False
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL.", "AddUpdateOrDeleteAccessTimeZones"), ex)
                AddUpdateOrDeleteAccessTimeZones = False
                ' The rethrow keeps the original stack trace, so callers receive the exception,
                ' not a False result.
                Throw
            Finally
                ' The Finally block runs after every Return and after the rethrow, so the command
                ' and data set are disposed on every path; all values needed from them have
                ' already been read by then.
                If Not cmd Is Nothing Then cmd.Dispose() : cmd = Nothing
                If Not ds Is Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function

        Public Function RetreiveAccessTimeZones(Optional ByVal AccessTimeZoneID As Integer = -1, Optional ByVal ConnectionString As String = "") As List(Of AccessTimeZone)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("val.RetrieveAccessTimeZones")

                cmd.CommandType = CommandType.StoredProcedure
                If AccessTimeZoneID <> -1 Then cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneID", SqlDbType.Int)).Value = AccessTimeZoneID
                ' An empty or missing connection string leaves the command without a connection,
                ' so the base helper's connection handling applies.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' No type argument is given, so the row type comes from the class's base type,
                ' AccessTimeZone.
                Return Me.GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAccessTimeZones"), ex)
                RetreiveAccessTimeZones = Nothing
                Throw
            Finally
                ' Only the command is disposed here; the list has already been built and returned
                ' by the time this runs.
                If Not cmd Is Nothing Then cmd.Dispose() : cmd = Nothing
            End Try
        End Function

        ''' <param name="Action">1=Add,2=Update,3=Delete</param>
        Public Function AddUpdateOrDeleteAccessTimeZoneRanges(ByRef AccessTimeZoneRange As AccessTimeZoneRange, ByVal Action As Integer, ByVal username As String) As Boolean
            ' Same flow as AddUpdateOrDeleteAccessTimeZones, but the parent AccessTimeZoneID and
            ' the user name are sent for every action, delete included.
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand
            Dim ds As DataSet
            Try
                cmd = New SqlCommand("val.AddUpdateOrDeleteAccessTimeZoneRanges")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneRangeID", SqlDbType.Int)).Value = AccessTimeZoneRange.AccessTimeZoneRangeID
                cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneID", SqlDbType.Int)).Value = AccessTimeZoneRange.AccessTimeZoneID
                ' For a delete, the day, time and sequence fields are left out and only the keys,
                ' action, outputs and user name are sent.
                If Action <> 3 Then
                    cmd.Parameters.Add(New SqlParameter("@StartDayOfWeek", SqlDbType.NVarChar)).Value = AccessTimeZoneRange.StartDayOfWeek
                    cmd.Parameters.Add(New SqlParameter("@StartTimeOfDay", SqlDbType.NVarChar)).Value = AccessTimeZoneRange.StartTimeOfDay
                    cmd.Parameters.Add(New SqlParameter("@EndDayOfWeek", SqlDbType.NVarChar)).Value = AccessTimeZoneRange.EndDayOfWeek
                    cmd.Parameters.Add(New SqlParameter("@EndTimeOfDay", SqlDbType.NVarChar)).Value = AccessTimeZoneRange.EndTimeOfDay
                    cmd.Parameters.Add(New SqlParameter("@SequenceNumber", SqlDbType.Int)).Value = AccessTimeZoneRange.SequenceNumber

                End If
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' @UserName is added after the output parameters; stored-procedure parameters are
                ' bound by name, so this order does not affect the call.
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = username
                ds = Me.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        AddUpdateOrDeleteAccessTimeZoneRanges = True
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                ' After an add, the new range key is written back
                                                ' into the caller's object, as in the time-zone
                                                ' method.
                                                AccessTimeZoneRange.AccessTimeZoneRangeID = cmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteAccessTimeZoneRanges", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                                Return False
                            End If

                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteAccessTimeZoneRanges"))
                            Return False
                        End If

                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteAccessTimeZoneRanges"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL. DS variable is nothing", "AddUpdateOrDeleteAccessTimeZoneRanges"))
                    Return False
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, AccessTimeZonesDAL.", "AddUpdateOrDeleteAccessTimeZoneRanges"), ex)
                AddUpdateOrDeleteAccessTimeZoneRanges = False
                Throw
            Finally
                If Not cmd Is Nothing Then cmd.Dispose() : cmd = Nothing
                If Not ds Is Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' AccessTimeZoneID has no default here, but passing -1 still drops the filter, exactly as
        ''' in RetreiveAccessTimeZones.
        ''' </summary>
        Public Function RetrieveAccessTimeZoneRanges(ByVal AccessTimeZoneID As Integer, Optional ByVal ConnectionString As String = "") As List(Of AccessTimeZoneRange)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("val.RetrieveAccessTimeZoneRanges")

                cmd.CommandType = CommandType.StoredProcedure
                If AccessTimeZoneID <> -1 Then cmd.Parameters.Add(New SqlParameter("@AccessTimeZoneID", SqlDbType.Int)).Value = AccessTimeZoneID
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' The explicit type argument is needed because the class's own base type is
                ' AccessTimeZone, while these rows map to AccessTimeZoneRange.
                Return Me.GetListFromCommand(Of AccessTimeZoneRange)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAccessTimeZoneRanges"), ex)
                RetrieveAccessTimeZoneRanges = Nothing
                Throw
            Finally
                If Not cmd Is Nothing Then cmd.Dispose() : cmd = Nothing
            End Try
        End Function
    End Class
End Namespace
