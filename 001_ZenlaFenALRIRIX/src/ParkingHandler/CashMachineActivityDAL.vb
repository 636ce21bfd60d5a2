Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
''' <summary>
''' Cash machine activity, read and recorded through prk stored procedures. Neither call sends a
''' property ID.
''' </summary>
Public Class CashMachineActivityDAL
    Inherits GenericDALv2(Of CashMachineActivity)

    ''' <summary>
    ''' Builds a stored procedure command and fills the list through the base class's
    ''' GetListFromCommand. A non-empty conn_string selects the overload that takes a connection
    ''' string; otherwise the overload without one is used.
    ''' </summary>
    Public Function RetrieveCashMachineActivity(Optional ByVal CashMachineActivityID As Integer = 0, Optional ByVal conn_string As String = "", Optional ByVal conn As SqlConnection = Nothing) As List(Of CashMachineActivity)
        Dim comm As SqlCommand = Nothing
        Dim result As List(Of CashMachineActivity)
        Try
            comm = New SqlCommand("prk.RetrieveCashMachineActivity")
            comm.CommandType = CommandType.StoredProcedure
            ' The ID is always sent; the default 0 is passed as 0, not left out.
            comm.Parameters.Add(New SqlParameter("@CashMachineActivityID", SqlDbType.Int)).Value = CashMachineActivityID
            ' A supplied connection is attached to the command before either GetListFromCommand
            ' overload runs. This method only disposes the command and never disposes conn, so the
            ' caller keeps ownership of it.
            If conn IsNot Nothing Then
                comm.Connection = conn
            End If
            ' Both Nothing and an empty string fall through to the single-argument overload.
            If Not String.IsNullOrEmpty(conn_string) Then
                result = MyBase.GetListFromCommand(comm, conn_string)
            Else
                result = MyBase.GetListFromCommand(comm)
            End If
        Catch ex As Exception
            ' Unlike the other reads here, errors are logged and swallowed: the caller gets
            ' Nothing instead of an exception, so Nothing can mean a failure.
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveCashMachineActivity"), ex)
            result = Nothing
        Finally
            ' Runs after both success and failure. The command is disposed here even after the
            ' catch has replaced the result with Nothing.
            If comm IsNot Nothing Then
                comm.Dispose()
            End If
            comm = Nothing
        End Try
        Return result
    End Function

    Public Function AddCashMachineActivity(ByVal CashMachineActivity As CashMachineActivity, Optional ByVal conn As SqlConnection = Nothing) As Boolean
        Dim result As Boolean
        Dim pComm As SqlCommand = Nothing
        Dim DS As DataSet = Nothing
        Try
            pComm = New SqlCommand("prk.AddCashMachineActivity")
            pComm.CommandType = CommandType.StoredProcedure
            If conn IsNot Nothing Then
                pComm.Connection = conn
            End If
            pComm.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = CashMachineActivity.DeviceID
            pComm.Parameters.Add(New SqlParameter("@CashMachineActivityTypeID", SqlDbType.Int)).Value = CashMachineActivity.CashMachineActivityTypeID
            pComm.Parameters.Add(New SqlParameter("@CashMachineActivityDescription", SqlDbType.NVarChar)).Value = CashMachineActivity.CashMachineActivityDescription
            ' @RowCount is written by the procedure and read back after execution to confirm that
            ' a row was affected.
            pComm.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            pComm.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' Without conn, the base class's default connection is used.
            DS = GetDataSetFromCommand(pComm)

            ' Each level of the returned data set is checked in turn: the data set, then the
            ' tables, then the rows. Each missing level gets its own log message before False is
            ' returned.
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The procedure reports failures as a result row with Error columns rather
                        ' than by raising. For example, ErrorNumber 0 with @RowCount 1 gives True.
                        ' ErrorNumber 0 with @RowCount 0 gives False and a warning. Any nonzero
                        ' ErrorNumber gives False, and the severity, state, procedure, line and
                        ' message are logged.
                        Dim _errorNumber As Integer = DS.Tables(0).Rows(0)("ErrorNumber")
                        If _errorNumber = 0 Then
                            ' result starts as False, so if this check fails the method returns
                            ' False without logging anything.
                            If pComm.Parameters.Contains("@RowCount") Then
                                If pComm.Parameters("@RowCount").Value > 0 Then
                                    result = True
                                Else
                                    result = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            result = False
                            _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumber:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                              "AddCashMachineActivity",
                             DS.Tables(0).Rows(0)("ErrorNumber"),
                             DS.Tables(0).Rows(0)("ErrorSeverity"),
                             DS.Tables(0).Rows(0)("ErrorState"),
                             DS.Tables(0).Rows(0)("ErrorProcedure"),
                             DS.Tables(0).Rows(0)("ErrorLine"),
                             DS.Tables(0).Rows(0)("ErrorMessage")))
                        End If
                    Else
                        result = False
                        _log.Error(String.Format("An error ocurred on method {0}, CashMachineActivityDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddCashMachineActivity"))
                    End If
                Else
                    result = False
                    _log.Error(String.Format("An error ocurred on method {0}, CashMachineActivityDAL. DS.Tables = 0, expecting > 0 ", "AddCashMachineActivity"))
                End If
            Else
                result = False
                _log.Error(String.Format("An error ocurred on method {0}, CashMachineActivityDAL. DS variable is nothing", "AddCashMachineActivity"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, CashMachineActivityDAL.", "AddCashMachineActivity"), ex)
            result = False
            ' The rethrow sends the original exception to the caller, so the False set just above
            ' is never returned.
            Throw
        Finally
            If pComm IsNot Nothing Then
                pComm.Dispose()
            End If
            pComm = Nothing
            ' The data set is disposed only after every value needed from it has been read into
            ' result.
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        Return result

    End Function
End Class
End Namespace
