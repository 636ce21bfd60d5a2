Imports CommonUtilities
Imports System.Data.SqlClient

Namespace ParkingHandler
''' <summary>
''' Writes managers' event log entries through prk.AddManagersEventLog.
''' </summary>
Public Class ManagersLogEventDAL
    Inherits GenericDALv2(Of AreasDAL)

#Region "Insert Operations"
    ''' <summary>
    ''' Inserts a managers event log record
    ''' </summary>
    ''' <param name="EventTypeID"></param>
    ''' <param name="EventEmployeeID"></param>
    ''' <param name="EventTicketNumber"></param>
    ''' <param name="EventNotes"></param>
    ''' <param name="conn"></param>
    ''' <returns></returns>
    Public Function AddManagersEventLog(ByVal EventTypeID As Integer _
                                        , ByVal EventEmployeeID As Integer _
                                        , ByVal EventTicketNumber As String _
                                        , ByVal EventNotes As String _
                                        , Optional ByVal conn As SqlConnection = Nothing) As Boolean


        ' Returns True only when ErrorNumber is 0 and @RowCount is above zero. Exceptions are
        ' logged and rethrown.
        Dim ErrorNumber As Integer
        ' Declared as Nothing before the Try so that the Finally block can test and dispose them
        ' even when the command is never built.
        Dim command As SqlCommand = Nothing
        Dim DS As DataSet = Nothing

        Try
            command = New SqlCommand("[prk].[AddManagersEventLog]")
            ' With StoredProcedure the text is used as a procedure name, and the parameters below
            ' are bound by name.
            command.CommandType = System.Data.CommandType.StoredProcedure
            'required parameters for insert proc
            With command
                .Parameters.Add(New SqlParameter("@EventTypeID", SqlDbType.Int)).Value = EventTypeID
                .Parameters.Add(New SqlParameter("@EventEmployeeID", SqlDbType.Int)).Value = EventEmployeeID
                ' With a Size set, SqlClient sends at most that many characters, so ticket numbers
                ' over 13 and notes over 1000 characters are cut off.
                .Parameters.Add(New SqlParameter("@EventTicketNumber", SqlDbType.NVarChar, 13)).Value = EventTicketNumber
                .Parameters.Add(New SqlParameter("@EventNotes", SqlDbType.NVarChar, 1000)).Value = EventNotes
                ' The @RowCount output value can be read only after GetDataSetFromCommand has run
                ' the command; the success check below reads it.
                .Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                .Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            End With

            ' Without conn, the base class supplies the connection.
            If Not conn Is Nothing Then
                command.Connection = conn
            End If

            'for external db
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' @PropertyID is sent only when the configured value is above 1. For example, a
            ' setting of 3 adds @PropertyID = 3, while a missing key falls back to "1" and the
            ' parameter is left out.
            If _PropertyID > 1 Then
                command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' The base class runs the command, and the procedure's first result set arrives as
            ' Tables(0).
            DS = MyBase.GetDataSetFromCommand(command)
            If Not DS Is Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The procedure must return an error row first, and ErrorNumber 0 there
                        ' means success.
                        ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                        ' Any branch that assigns nothing leaves the function's implicit Boolean
                        ' result at False. That is the case when @RowCount is somehow absent.
                        If ErrorNumber = 0 Then
                            If command.Parameters.Contains("@RowCount") Then
                                ' If the procedure leaves @RowCount as NULL, CInt throws, and the
                                ' Catch block logs and rethrows. For example, a single inserted
                                ' row gives @RowCount = 1, and the method returns True.
                                If CInt(command.Parameters.Item("@RowCount").Value) > 0 Then
                                    AddManagersEventLog = True

                                Else
                                    AddManagersEventLog = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddManagersEventLog = False
                            ' The error row must also carry the ErrorSeverity, ErrorState,
                            ' ErrorProcedure, ErrorLine and ErrorMessage columns. A missing column
                            ' throws here and lands in the Catch block.
                            _log.Error(String.Format("An error ocurred on method {0}, CashDrawer. " &
                                            "ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} " _
                                            , "AddOpenCashDrawer" _
                                            , DS.Tables(0).Rows(0).Item("ErrorNumber") _
                                            , DS.Tables(0).Rows(0).Item("ErrorSeverity") _
                                            , DS.Tables(0).Rows(0).Item("ErrorState") _
                                            , DS.Tables(0).Rows(0).Item("ErrorProcedure") _
                                            , DS.Tables(0).Rows(0).Item("ErrorLine") _
                                            , DS.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        ' An empty first table counts as failure and returns False rather than
                        ' throwing.
                        AddManagersEventLog = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddManagersLogEvent"))

                    End If
                Else
                    ' A DataSet with no tables is handled the same way: it is logged and returns
                    ' False.
                    AddManagersEventLog = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "AddManagersLogEvent"))

                End If
            Else
                ' A Nothing DataSet from the base class also returns False without an exception.
                AddManagersEventLog = False
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "AddManagersLogEvent"))

            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddManagersLogEvent"), ex)
            AddManagersEventLog = False
            ' The bare Throw keeps the original stack trace, and the Finally block still disposes
            ' the command and DataSet before the exception leaves.
            Throw
        Finally
            If Not command Is Nothing Then
                ' Disposing the SqlCommand does not close a caller-supplied connection, so the
                ' caller still owns conn.
                command.Dispose()
            End If
            command = Nothing
            If Not DS Is Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

    End Function

#End Region

End Class
End Namespace
