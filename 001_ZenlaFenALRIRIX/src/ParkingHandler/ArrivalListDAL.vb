Imports ZenlaFen.ALRIRIX.ParkingHandler
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class ArrivalListDAL
    Inherits GenericDALv2(Of AreasDAL)

#Region " Methods "
    Public Function AddArrivalListLog(ByVal CreatedDatetime As String, Optional ByVal conn As SqlConnection = Nothing) As Boolean
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("[prk].[AddArrivalListLog]")
            cmd.CommandType = CommandType.StoredProcedure
            ' Passed as text of up to 100 characters, with no parsing or format check done here.
            cmd.Parameters.Add(New SqlParameter("@CreatedDatetime", SqlDbType.NVarChar, 100)).Value = CreatedDatetime
            ' @RowCount and @Identity are output parameters filled by the procedure. Only
            ' @RowCount is read below, after GetDataSetFromCommand has run.
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' When conn is given, the command runs on the caller's connection; otherwise the base
            ' class picks one.
            If conn IsNot Nothing Then cmd.Connection = conn

            ' Read from configuration on each call with "1" as the fallback, so a missing setting
            ' leaves @PropertyID off.
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' With no Action here, this property rule applies on every call: the value is sent
            ' only when above 1.
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            ' The first table is expected to hold one status row with the columns ErrorNumber,
            ' ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and ErrorMessage. A missing
            ' column makes the row lookup throw, which ends in the Catch.
            ds = Me.GetDataSetFromCommand(cmd)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Status row: ErrorNumber 0 means the procedure finished without error,
                        ' and @RowCount then decides the result.
                        Dim ErrNumber As Integer = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If ErrNumber = 0 Then
                            ' @RowCount was added above, so this test always passes. If it failed,
                            ' the function would return its default False with no log entry.
                            If cmd.Parameters.Contains("@RowCount") Then
                                ' A DBNull @RowCount makes CInt throw, which also ends in the
                                ' Catch.
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    AddArrivalListLog = True
                                Else
                                    AddArrivalListLog = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddArrivalListLog = False
                            _log.Error(String.Format("An error ocurred on method {0}, CashDrawer. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddArrivalListLog", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        AddArrivalListLog = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddArrivalListLog"))
                    End If
                Else
                    AddArrivalListLog = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "AddArrivalListLog"))
                End If
            Else
                AddArrivalListLog = False
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "AddArrivalListLog"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddArrivalListLog"), ex)
            AddArrivalListLog = False
            Throw
        Finally
            ' Runs on every path, including the rethrow. cmd and ds may still be Nothing if the
            ' failure came before they were set.
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
            If ds IsNot Nothing Then ds.Dispose()
            ds = Nothing
        End Try
    End Function
#End Region
End Class
End Namespace
