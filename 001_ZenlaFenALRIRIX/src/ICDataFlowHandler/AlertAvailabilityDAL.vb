' Reads and writes per-user weekly alert availability through two stored procedures in the icd
' schema, mapping result rows to AlertAvailability objects. Each method builds a SqlCommand and
' passes it to the inherited GetDataSetFromCommand. It then inspects the returned DataSet and
' disposes the command and DataSet in a Finally block. The write method decides success from a
' status row with an ErrorNumber column and from the @RowCount output parameter, and it writes a
' new identity back into the caller's object. Exceptions are logged and rethrown rather than
' turned into a return value.
Option Explicit On
Option Infer Off
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ICDataFlowHandler
Public Class AlertAvailabilityDAL
    Inherits GenericDALv2(Of AlertAvailability)

    ''' <summary>
    ''' Integer.MinValue marks an argument as not given, and such arguments are left off the command
    ''' entirely. Calling with no arguments therefore sends no filter parameters at all.
    ''' </summary>
    Public Function RetrieveAlertAvailability(Optional AlertAvailabilityID As Integer = Integer.MinValue _
                                     , Optional UserID As Integer = Integer.MinValue) As AlertAvailability
        ' Starts as an empty object, so when the query returns no rows the caller gets a new
        ' AlertAvailability with default values rather than Nothing.
        Dim rAlertAvailability As New AlertAvailability
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try

            cmd = New SqlCommand("[icd].[RetrieveAlert_Availability]")
            cmd.CommandType = CommandType.StoredProcedure

            ' For example, RetrieveAlertAvailability(UserID:=7) adds only @UserID = 7 and no
            ' @AlertAvailabilityID.
            If Not AlertAvailabilityID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@AlertAvailabilityID", SqlDbType.Int)).Value = AlertAvailabilityID
            If Not UserID.Equals(Integer.MinValue) Then cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID


            ds = Me.GetDataSetFromCommand(cmd)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                ' Only the first converted row is kept; any further rows in the first table are
                ' ignored.
                If ds.Tables(0).Rows.Count > 0 Then rAlertAvailability = ConnectionHelper.ConvertToList(Of AlertAvailability)(ds.Tables(0))(0)
            End If
        Catch ex As Exception
            ' The error is logged and the same exception is rethrown, so callers never receive a
            ' value from this path.
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetrieveAlertAvailability"), ex)
            rAlertAvailability = Nothing
            Throw (ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return rAlertAvailability
    End Function

    ''' <summary>
    ''' Action selects the operation. The code treats 1 as an insert that returns an identity, and 3
    ''' or 5 as needing no user or schedule fields. Returns True only when the procedure reports
    ''' ErrorNumber 0 and a positive row count. ErrorId is written only when a non-zero ErrorNumber
    ''' comes back; otherwise it keeps the caller's value.
    ''' </summary>
    Public Function AddUpdateOrDeleteAlertAvailability(ByRef AlertAvailability As AlertAvailability,
                                              ByVal UserName As String,
                                              ByVal Action As Integer,
                             Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim rBool As Boolean
        Dim errorNum As Integer
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("icd.AddUpdateOrDeleteAlertAvailability")
            cmd.CommandType = CommandType.StoredProcedure
            ' Sent for every action. For an insert it carries whatever ID the object holds, which
            ' is replaced afterwards from @Identity.
            cmd.Parameters.Add(New SqlParameter("@AlertAvailabilityID", SqlDbType.Int)).Value = AlertAvailability.AlertAvailabilityID

            'Don't delete, but modify
            If Not Action = 3 And Not Action = 5 Then
                ' Reached for every action other than 3 and 5; those send only the ID, action,
                ' user name and output parameters.
                cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = AlertAvailability.UserID
                ' Each day is a Start/End pair gated only on Start. If Start is Nothing, neither
                ' value is sent. If Start is present, End is added whatever it holds.
                If Not AlertAvailability.SundayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@SundayStart", SqlDbType.NVarChar)).Value = AlertAvailability.SundayStart
                    cmd.Parameters.Add(New SqlParameter("@SundayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.SundayEnd
                End If
                If Not AlertAvailability.MondayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@MondayStart", SqlDbType.NVarChar)).Value = AlertAvailability.MondayStart
                    cmd.Parameters.Add(New SqlParameter("@MondayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.MondayEnd
                End If
                If Not AlertAvailability.TuesdayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@TuesdayStart", SqlDbType.NVarChar)).Value = AlertAvailability.TuesdayStart
                    cmd.Parameters.Add(New SqlParameter("@TuesdayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.TuesdayEnd
                End If
                If Not AlertAvailability.WednesdayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@WednesdayStart", SqlDbType.NVarChar)).Value = AlertAvailability.WednesdayStart
                    cmd.Parameters.Add(New SqlParameter("@WednesdayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.WednesdayEnd
                End If
                If Not AlertAvailability.ThursdayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@ThursdayStart", SqlDbType.NVarChar)).Value = AlertAvailability.ThursdayStart
                    cmd.Parameters.Add(New SqlParameter("@ThursdayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.ThursdayEnd
                End If
                If Not AlertAvailability.FridayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@FridayStart", SqlDbType.NVarChar)).Value = AlertAvailability.FridayStart
                    cmd.Parameters.Add(New SqlParameter("@FridayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.FridayEnd
                End If
                If Not AlertAvailability.SaturdayStart Is Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@SaturdayStart", SqlDbType.NVarChar)).Value = AlertAvailability.SaturdayStart
                    cmd.Parameters.Add(New SqlParameter("@SaturdayEnd", SqlDbType.NVarChar)).Value = AlertAvailability.SaturdayEnd
                End If

            End If

            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' @RowCount and @Identity are filled by the procedure and read back from
            ' cmd.Parameters once GetDataSetFromCommand returns.
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = Me.GetDataSetFromCommand(cmd)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first result row is a status row, and ErrorNumber 0 means success.
                        ' For any other number, the same row's ErrorSeverity, ErrorState,
                        ' ErrorProcedure, ErrorLine and ErrorMessage columns go into the log
                        ' entry.
                        errorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                        If errorNum = 0 Then
                            'successful execution
                            If cmd.Parameters.Contains("@RowCount") Then 'update, delete, found the record, added recod.
                                ' A zero row count with ErrorNumber 0 leaves the result False and
                                ' logs a warning instead of an error.
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    rBool = True
                                    If Action = 1 Then
                                        'in case we added and need the id back to the USerObj.
                                        If cmd.Parameters.Contains("@Identity") Then
                                            ' Copied into the ByRef object. After an insert where
                                            ' the procedure reports identity 42, the caller's
                                            ' AlertAvailabilityID becomes 42.
                                            AlertAvailability.AlertAvailabilityID = CInt(cmd.Parameters("@Identity").Value)
                                        End If
                                    End If
                                Else
                                    'Row Countis 0
                                    rBool = False  'Really warning, cannot happen
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If

                        Else
                            rBool = False
                            ' Hands the database error number back through the optional ByRef
                            ' argument, so the caller can react to specific failures.
                            ErrorId = errorNum
                            _log.Error(String.Format("An error ocurred on method {0}, AlertAvailabilityDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteAlertAvailability", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                        End If
                    Else
                        ' A first table with no rows, a DataSet with no tables, or a Nothing
                        ' DataSet each give False and an error log entry, without an exception.
                        rBool = False 'AddUpdateOrDeleteAlertAvailability
                        _log.Error(String.Format("An error ocurred on method {0}, AlertAvailabilityDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteAlertAvailability"))
                    End If
                Else
                    rBool = False
                    _log.Error(String.Format("An error ocurred on method {0}, AlertAvailabilityDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteAlertAvailability"))
                End If

            Else
                rBool = False
                _log.Error(String.Format("An error ocurred on method {0}, AlertAvailabilityDAL. DS variable is nothing", "AddUpdateOrDeleteAlertAvailability"))
            End If
        Catch ex As Exception
            ' Unlike the cases above, exceptions raised while building or running the command
            ' reach the caller after logging.
            _log.Error(String.Format("An error ocurred on method {0}, AlertAvailabilityDAL.", "AddUpdateOrDeleteAlertAvailability"), ex)
            rBool = False
            Throw (ex)
        Finally
            ' Runs on success and on failure, releasing the command and DataSet in either case.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        ' Reached only when no exception escaped; rBool is False on every path that did not set it
        ' True.
        Return rBool
    End Function

End Class
End Namespace
