' Writes and reads data-stream history rows through two stored procedures in the icd schema. It
' runs each command with the inherited GetDataSetFromCommand and logs through the inherited _log.
' AddDataStreamHistory sends one reading with a fixed Add action and judges success from an
' ErrorNumber status row plus the @RowCount output, reporting every failure as False rather than
' throwing. RetrieveDataStreamsHistory turns its optional arguments into filters, sending only
' those the caller supplied, and maps the first result table to DataStreamHistory objects,
' rethrowing any exception after logging it. Each method creates its own command per call and
' disposes it before returning.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports CommonUtilities.Enums
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ICDataFlowHandler
    ''' <summary>
    ''' Holds no fields of its own, so calls do not share state; both methods rely on the base class
    ''' for running commands and for logging.
    ''' </summary>
    Public Class DataStreamsHistoryDAL
        Inherits CommonUtilities.GenericDALv2(Of DataStream)


#Region "      Query Functions"


        ''' <summary>
        ''' Add/Update/Delete a DataStreamHistory
        ''' </summary>
        ''' <param name="DataStreamHistory"></param>
        ''' <param name="UserName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddDataStreamHistory(ByRef DataStreamHistory As BRAMEVEX_Objects.DataStreamHistory, ByVal UserName As String, ByVal ParametersUsed As String) As Boolean

            ' Declared outside the Try so the Finally block can dispose whichever of the command
            ' and DataSet were actually created, even when an exception stops the method partway.
            Dim Cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Try

                Cmd = New SqlCommand("[icd].[AddDataStreamsHistory]")
                Cmd.CommandType = CommandType.StoredProcedure

                Dim param As SqlParameter

                param = Cmd.Parameters.Add(New SqlParameter("@DataStreamID", SqlDbType.BigInt))
                param.Value = DataStreamHistory.DataStreamID

                param = Cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int))
                param.Value = DataStreamHistory.LocationID

                param = Cmd.Parameters.Add(New SqlParameter("@Value", SqlDbType.Decimal))
                param.Value = DataStreamHistory.Value

                param = Cmd.Parameters.Add(New SqlParameter("@ForceUpdate", SqlDbType.Bit))
                param.Value = DataStreamHistory.ForceUpdate

                param = Cmd.Parameters.Add(New SqlParameter("@ParametersUsed", SqlDbType.NVarChar))
                param.Value = ParametersUsed

                ' The action is always Actions.Add here, so this method only ever asks the
                ' procedure for the Add action.
                param = Cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int))
                param.Value = Actions.Add

                ' @RowCount has no input value; it is read back after the call to tell whether the
                ' procedure reported writing a row.
                param = Cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int))
                param.Direction = ParameterDirection.Output

                param = Cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar))
                param.Value = UserName

                ' The procedure is expected to return a status table whose first row has an
                ' ErrorNumber column, and the @RowCount output is read from Cmd afterwards, so the
                ' checks below depend on this call having run the command to completion.
                DS = MyBase.GetDataSetFromCommand(Cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' CInt throws if the ErrorNumber column is missing or DBNull; the
                            ' Catch below then turns that into a False return.
                            Dim ErrorNumber As Integer = CInt(DS.Tables(0).Rows(0).Item("ErrorNumber"))
                            If ErrorNumber = 0 Then 'Success
                                If Cmd.Parameters.Contains("@RowCount") Then
                                    Dim RowCount As Integer = CInt(Cmd.Parameters("@RowCount").Value)
                                    ' Example: ErrorNumber 0 and @RowCount 1 returns True;
                                    ' ErrorNumber 0 and @RowCount 0 logs a warning and returns
                                    ' False, so a call that changed nothing is not reported as
                                    ' success.
                                    If RowCount > 0 Then
                                        Return True
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                ' Copies the status row's diagnostic columns into one log entry; a
                                ' DBNull in any of them makes CStr throw, and the general Catch
                                ' handles it instead.
                                _log.Error(String.Format("An error ocurred on method {0}, DataStreamsHistoryDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", NameOf(AddDataStreamHistory),
                                                CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorState")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorLine")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                Return False
                            End If

                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, DataStreamsHistoryDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", NameOf(AddDataStreamHistory)))
                            Return False
                        End If
                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, DataStreamsHistoryDAL. DS.Tables = 0, expecting > 0 ", NameOf(AddDataStreamHistory)))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, DataStreamsHistoryDAL. DS variable is nothing", NameOf(AddDataStreamHistory)))
                    Return False
                End If

            Catch ex As Exception
                ' Any exception, from building parameters, running the command or reading the
                ' result, is logged and swallowed, so callers see only False and must look in the
                ' log for the cause.
                _log.Error(String.Format("An error ocurred on method {0}, DataStreamsHistoryDAL.", NameOf(AddDataStreamHistory)), ex)
                Return False
            Finally
                ' Runs after the return value has been chosen, so disposing here does not change
                ' the result.
                If Not Cmd Is Nothing Then
                    Cmd.Dispose()
                End If
                Cmd = Nothing
                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try

        End Function


        ''' <summary>
        ''' Retrieves the recorded history of data streams.
        ''' </summary>
        ''' <param name="DataStreamID"></param>
        ''' <param name="RetrievedDateTime"></param>
        ''' <param name="RetrievedDateTimeStart"></param>
        ''' <param name="RetrievedDateTimeEnd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RetrieveDataStreamsHistory(Optional DataStreamID As Integer = Integer.MinValue,
                                                   Optional ByVal RetrievedDateTime As DateTime = Nothing,
                                                   Optional ByVal RetrievedDateTimeStart As DateTime = Nothing,
                                                   Optional ByVal RetrievedDateTimeEnd As DateTime = Nothing,
                                                   Optional ByVal LocationID As Integer = Integer.MinValue) As List(Of DataStreamHistory)
            Dim Cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            ' Starts as an empty list, so a query that matches no rows returns an empty list
            ' rather than Nothing.
            Dim ResultList As New List(Of DataStreamHistory)
            Try
                Cmd = New SqlCommand("[icd].[RetrieveDataStreamsHistory]")
                Cmd.CommandType = CommandType.StoredProcedure


                ' Integer.MinValue marks an omitted argument, and such filters are left off the
                ' command entirely. Example: RetrieveDataStreamsHistory(LocationID:=5) sends only
                ' @LocationID = 5.
                If Not DataStreamID.Equals(Integer.MinValue) Then
                    Dim param1 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@DataStreamID", SqlDbType.Int))
                    param1.Value = DataStreamID
                End If

                If Not LocationID.Equals(Integer.MinValue) Then
                    Dim param13 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int))
                    param13.Value = LocationID
                End If

                ' An omitted DateTime arrives as Nothing, which is DateTime.MinValue and lies
                ' below the range SQL Server's datetime type accepts; only values the helper
                ' accepts are sent, so unset dates add no filter.
                If DBHelper.IsValidSqlDateTime(RetrievedDateTime) Then
                    Dim param16 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@RetrievedDateTime", SqlDbType.DateTime))
                    param16.Value = RetrievedDateTime
                End If

                If DBHelper.IsValidSqlDateTime(RetrievedDateTimeStart) Then
                    Dim param17 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@RetrievedDateTimeStart", SqlDbType.DateTime))
                    param17.Value = RetrievedDateTimeStart
                End If

                If DBHelper.IsValidSqlDateTime(RetrievedDateTimeEnd) Then
                    Dim param18 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@RetrievedDateTimeEnd", SqlDbType.DateTime))
                    param18.Value = RetrievedDateTimeEnd
                End If

                DS = MyBase.GetDataSetFromCommand(Cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' Only the first result table is used; ConvertToList maps its columns
                            ' onto DataStreamHistory properties.
                            ResultList = CommonUtilities.ConnectionHelper.ConvertToList(Of DataStreamHistory)(DS.Tables(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveDataStreamsToBeUpdated"), ex)
                ResultList = Nothing
                ' Unlike the add method, failures here are rethrown after logging, so callers
                ' receive the exception; the assignment of Nothing to ResultList never reaches
                ' them.
                Throw
            Finally
                If Not Cmd Is Nothing Then
                    Cmd.Dispose()
                End If
                Cmd = Nothing
                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
            Return ResultList
        End Function
#End Region

    End Class
End Namespace
