' Stores and reads hotel interface batch transactions and records interface status messages by
' calling stored procedures in the htl schema through the inherited GenericDALv2 helpers. The
' write methods can run on a connection supplied by the caller, so they can share that caller's
' connection. Both write methods read the same status row as the area code: the first row of the
' first result table must carry ErrorNumber 0 and @RowCount must be above 0 for the call to count
' as a success. Each method builds a fresh SqlCommand and disposes it in Finally. Failed writes
' are logged and rethrown, while a failed retrieval is logged and returns Nothing.
Option Explicit On

#Region " Imports statements "

Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

#End Region

Namespace ParkingHandler

    ''' <summary>
    ''' Data access for HotelInterfaceBatchTransaction records; the generic base makes
    ''' GetListFromCommand return that type.
    ''' </summary>
    Public Class HotelInterfaceDAL

        Inherits GenericDALv2(Of HotelInterfaceBatchTransaction)

        Public Sub New()
            MyBase.New()
        End Sub

#Region " HotelInterfaceBatchTransaction "

        ''' <summary>
        ''' Fetches batch transactions via htl.RetrieveHotelInterfaceBatchTransaction; how
        ''' RetrievalType, HotelID and TransactionID select rows is decided by the procedure.
        ''' </summary>
        Public Function RetrieveHotelInterfaceBatchTransactions(ByVal RetrievalType As Integer,
                                                                     ByVal HotelID As Integer,
                                                                     Optional ByVal TransactionID As Integer = 0,
                                                                     Optional ByVal conn_string As String = "") As List(Of HotelInterfaceBatchTransaction)

            Dim lRetVal As List(Of HotelInterfaceBatchTransaction)
            Dim cmd As SqlCommand

            Try
                cmd = New SqlCommand("htl.RetrieveHotelInterfaceBatchTransaction")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlParameter("@RetrievalType", SqlDbType.Int)).Value = RetrievalType

                ' All three parameters are always sent, so the default TransactionID of 0 reaches
                ' the procedure as the value 0, not as an absent parameter.
                cmd.Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.Int)).Value = TransactionID

                cmd.Parameters.Add(New SqlParameter("@HotelID", SqlDbType.Int)).Value = HotelID

                ' The connection string, even when empty, is passed straight to the inherited
                ' helper, which decides how to use it.
                lRetVal = GetListFromCommand(cmd, conn_string)
            Catch ex As Exception
                ' Errors are logged and swallowed here: the method returns Nothing instead of
                ' throwing, so callers must test for Nothing before using the list.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveHotelInterfaceBatchTransactions"), ex)
                lRetVal = Nothing
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return lRetVal

        End Function

        Public Function AddUpdateOrDeleteHotelInterfaceBatchTransaction(ByVal HotelInterfaceBatchTransaction As HotelInterfaceBatchTransaction,
                                                                        ByVal Action As Integer,
                                                                        Optional conn As SqlConnection = Nothing) As Boolean
            Dim lRetVal As Boolean
            Dim ErrorNumber As Integer

            Dim cmd As SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlCommand("htl.AddUpdateOrDeleteHotelInterfaceBatchTransaction")
                cmd.CommandType = CommandType.StoredProcedure
                ' An external connection is only attached to the command; disposing the SqlCommand
                ' in Finally does not close or dispose it, so the caller keeps ownership of it.
                If conn IsNot Nothing Then cmd.Connection = conn

                ' TransactionID is sent only for update and delete; an add omits it and receives
                ' the generated key through @Identity instead.
                If Action = Enums.ActionType.Delete Or Action = Enums.ActionType.Update Then
                    cmd.Parameters.Add(New SqlParameter("@TransactionID", SqlDbType.Int)).Value = HotelInterfaceBatchTransaction.TransactionID
                End If

                ' A delete sends just the key, the action and the two output parameters; every
                ' other action also sends the full message, response, port and hotel fields.
                If Not Action = Enums.ActionType.Delete Then
                    cmd.Parameters.Add(New SqlParameter("@Message", SqlDbType.NVarChar)).Value = HotelInterfaceBatchTransaction.Message

                    ' A DateTime compared with Nothing is compared with DateTime.MinValue, which
                    ' falls outside the SQL Server datetime range, so an unset time is sent as
                    ' DBNull.
                    If HotelInterfaceBatchTransaction.MessageReceivedDateTime <> Nothing Then
                        cmd.Parameters.Add(New SqlParameter("@MessageReceivedDateTime", SqlDbType.DateTime)).Value = HotelInterfaceBatchTransaction.MessageReceivedDateTime
                    Else
                        cmd.Parameters.Add(New SqlParameter("@MessageReceivedDateTime", SqlDbType.DateTime)).Value = DBNull.Value
                    End If

                    cmd.Parameters.Add(New SqlParameter("@Port", SqlDbType.Int)).Value = HotelInterfaceBatchTransaction.Port

                    ' Message and Response are assigned as they are, with no DBNull substitution,
                    ' unlike the two date fields.
                    cmd.Parameters.Add(New SqlParameter("@Response", SqlDbType.NVarChar)).Value = HotelInterfaceBatchTransaction.Response

                    If HotelInterfaceBatchTransaction.ResponseDateTime <> Nothing Then
                        cmd.Parameters.Add(New SqlParameter("@ResponseDateTime", SqlDbType.DateTime)).Value = HotelInterfaceBatchTransaction.ResponseDateTime
                    Else
                        cmd.Parameters.Add(New SqlParameter("@ResponseDateTime", SqlDbType.DateTime)).Value = DBNull.Value
                    End If

                    cmd.Parameters.Add(New SqlParameter("@HotelID", SqlDbType.Int)).Value = HotelInterfaceBatchTransaction.HotelID

                End If

                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' The output parameters are read from cmd only after this call has filled the data
                ' set.
                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Example: an add that returns @RowCount 1 and @Identity 7
                                    ' gives True and sets TransactionID to 7; @RowCount 0 gives
                                    ' False with a warning.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        lRetVal = True
                                        If Action = Enums.ActionType.Add Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                HotelInterfaceBatchTransaction.TransactionID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        lRetVal = False
                                        _log.Warn(String.Format("Warning: Operation executed without error, but Row Count equals 0."))
                                    End If
                                End If
                            Else
                                ' A non-zero ErrorNumber returns False and logs every status
                                ' column; no exception is raised for a procedure-reported error.
                                lRetVal = False

                                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. " &
                                                                "ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, " &
                                                                "Line:{5}, Message:{6} ",
                                                                "AddUpdateOrDeleteHotelInterfaceBatchTransaction",
                                                                ds.Tables(0).Rows(0)("ErrorNumber"),
                                                                ds.Tables(0).Rows(0)("ErrorSeverity"),
                                                                ds.Tables(0).Rows(0)("ErrorState"),
                                                                ds.Tables(0).Rows(0)("ErrorProcedure"),
                                                                ds.Tables(0).Rows(0)("ErrorLine"),
                                                                ds.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' A missing data set, a data set with no tables, or a first table with
                            ' no rows each give False and a separate error log entry.
                            lRetVal = False
                            _log.Error(String.Format("An error ocurred on method {0}, EftposTransactionDAL. " &
                                                            "DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteHotelInterfaceBatchTransaction"))
                        End If
                    Else
                        lRetVal = False
                        _log.Error(String.Format("An error ocurred on method {0}, EftposTransactionDAL. " &
                                                        "DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteHotelInterfaceBatchTransaction"))
                    End If
                Else
                    lRetVal = False
                    _log.Error(String.Format("An error ocurred on method {0}, EftposTransactionDAL. " &
                                                    "DS variable is nothing", "AddUpdateOrDeleteHotelInterfaceBatchTransaction"))
                End If

            Catch ex As Exception
                ' Exceptions are logged and rethrown, so the caller sees the original error and
                ' the False set here is never returned.
                _log.Error(String.Format("An error ocurred on method {0}, EftposTransactionDAL.", "AddUpdateOrDeleteHotelInterfaceBatchTransaction"), ex)
                lRetVal = False
                Throw
            Finally
                ' Only the command and the data set are released here; a connection passed in
                ' through conn stays open for the caller.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return lRetVal
        End Function

        Public Function AddInterfaceStatus(ByVal ResultText As String,
                                           Optional conn As SqlConnection = Nothing) As Boolean

            Dim lRetVal As Boolean

            Dim ErrorNumber As Integer

            Dim cmd As SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlCommand("[htl].[AddInterfaceStatus]")
                cmd.CommandType = CommandType.StoredProcedure

                If conn IsNot Nothing Then cmd.Connection = conn

                cmd.Parameters.Add(New SqlParameter("@ResultText", SqlDbType.NVarChar)).Value = ResultText

                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' The generated key returned in @Identity is not copied anywhere; only @RowCount
                ' affects the result.
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                ds = Me.GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Throws if the status row has no ErrorNumber column or holds a value
                            ' CInt cannot convert; that exception is handled by the Catch below,
                            ' which rethrows.
                            ErrorNumber = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        lRetVal = True
                                    Else
                                        lRetVal = False
                                        _log.Warn(String.Format("Warning: Operation executed without error, but Row Count equals 0."))
                                    End If
                                End If
                            Else
                                ' A procedure-reported error gives False, and the full status row
                                ' is logged.
                                lRetVal = False

                                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. " &
                                                                "ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, " &
                                                                "Line:{5}, Message:{6} ",
                                                                "AddInterfaceStatus",
                                                                ds.Tables(0).Rows(0)("ErrorNumber"),
                                                                ds.Tables(0).Rows(0)("ErrorSeverity"),
                                                                ds.Tables(0).Rows(0)("ErrorState"),
                                                                ds.Tables(0).Rows(0)("ErrorProcedure"),
                                                                ds.Tables(0).Rows(0)("ErrorLine"),
                                                                ds.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' An empty first table, no tables, or no data set each give False with
                            ' an error log entry, and no exception.
                            lRetVal = False
                            _log.Error(String.Format("An error ocurred on method {0}, HotelInterfaceDAL. " &
                                                            "DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddInterfaceStatus"))
                        End If
                    Else
                        lRetVal = False
                        _log.Error(String.Format("An error ocurred on method {0}, HotelInterfaceDAL. " &
                                                        "DS.Tables = 0, expecting > 0 ", "AddInterfaceStatus"))
                    End If
                Else
                    lRetVal = False
                    _log.Error(String.Format("An error ocurred on method {0}, HotelInterfaceDAL. " &
                                                    "DS variable is nothing", "AddInterfaceStatus"))
                End If

            Catch ex As Exception
                ' Any exception is logged and rethrown to the caller after the Finally block has
                ' disposed the command and the data set.
                _log.Error(String.Format("An error ocurred on method {0}, HotelInterfaceDAL.", "AddInterfaceStatus"), ex)
                lRetVal = False
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return lRetVal
        End Function


#End Region

    End Class

End Namespace
