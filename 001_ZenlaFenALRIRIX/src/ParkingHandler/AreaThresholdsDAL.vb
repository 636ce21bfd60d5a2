' Reads and writes per-area thresholds through prk stored procedures, running each command with
' the inherited GenericDALv2 helpers. The two readers share one procedure and one filter set:
' RetrieveAreaThresholds maps the first result table to AreaThreshold objects, while
' RetrieveAreaThresholdsDT returns a copy of that table. AddUpdateOrDeleteAreaThreshold sends a
' threshold with an action code, checks the returned status row and @RowCount output, and writes
' @Identity back for Action 1. Each method logs and rethrows any exception and disposes its
' command and data set in Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class AreaThresholdsDAL
    Inherits GenericDALv2(Of AreaThreshold)

    ' Gather list of Area Thresholds based on the AreaID and ThresholdKey
    Public Function RetrieveAreaThresholds(Optional ByVal AreaID As Integer = -1,
                                           Optional ByVal ThresholdKey As String = "",
                                           Optional ByVal ForMaintenance As Boolean = False,
                                           Optional ByVal ConnectionString As String = "") As List(Of AreaThreshold)
        Dim comm As SqlCommand = Nothing
        ' result is set only inside the checks below; with no data set it is never assigned and
        ' the method returns Nothing.
        Dim result As List(Of AreaThreshold)
        Dim DS As DataSet = Nothing
        Try
            comm = New SqlCommand("prk.RetrieveAreaThresholds")
            comm.CommandType = CommandType.StoredProcedure
            ' Every filter is optional: -1, an empty key and False each leave their parameter off,
            ' so a call with no arguments sends at most @PropertyID.
            If AreaID <> -1 Then
                comm.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID
            End If
            If ThresholdKey <> "" Then
                comm.Parameters.Add(New SqlParameter("ThresholdKey", SqlDbType.NVarChar)).Value = ThresholdKey
            End If
            ' @ForMaintenance is only ever sent as 1; False omits the parameter rather than
            ' sending 0.
            If ForMaintenance Then
                comm.Parameters.Add("@ForMaintenance", SqlDbType.Bit).Value = ForMaintenance
            End If
            ' The property rule matches the other data classes: configured "3" adds @PropertyID =
            ' 3, while the fallback "1" adds nothing.
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                comm.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' A given connection string becomes a new SqlConnection on the command; otherwise no
            ' connection is set here before GetDataSetFromCommand runs it.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                comm.Connection = New SqlConnection(ConnectionString)
            End If

            DS = MyBase.GetDataSetFromCommand(comm)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    ' An empty first table returns Nothing rather than an empty list, so callers
                    ' must test for Nothing before iterating.
                    If DS.Tables(0).Rows.Count > 0 Then
                        result = ConnectionHelper.ConvertToList(Of AreaThreshold)(DS.Tables(0))
                    Else
                        result = Nothing
                    End If
                Else
                    result = Nothing
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAreaThresholds"), ex)
            result = Nothing
            Throw
        Finally
            If comm IsNot Nothing Then
                comm.Dispose()
            End If
            comm = Nothing
            ' DS is disposed on every path, after the list or Nothing has been taken from it.
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try
        Return result

    End Function

    ' Gather list of Area Thresholds as a DT based on the AreaID and ThresholdKey
    Public Function RetrieveAreaThresholdsDT(Optional ByVal AreaID As Integer = -1,
                                           Optional ByVal ThresholdKey As String = "",
                                           Optional ByVal ForMaintenance As Boolean = False,
                                           Optional ByVal ConnectionString As String = "") As DataTable
        Dim comm As SqlCommand = Nothing
        ' Callers get this initial Nothing for a missing data set, no tables or zero rows.
        Dim result As DataTable = Nothing
        Dim DS As DataSet = Nothing
        Try
            ' Same procedure and parameter rules as RetrieveAreaThresholds; only the return shape
            ' differs.
            comm = New SqlCommand("prk.RetrieveAreaThresholds")
            comm.CommandType = CommandType.StoredProcedure
            If AreaID <> -1 Then
                comm.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID
            End If
            If ThresholdKey <> "" Then
                comm.Parameters.Add(New SqlParameter("ThresholdKey", SqlDbType.NVarChar)).Value = ThresholdKey
            End If
            If ForMaintenance Then
                comm.Parameters.Add("@ForMaintenance", SqlDbType.Bit).Value = ForMaintenance
            End If
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                comm.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            If Not String.IsNullOrEmpty(ConnectionString) Then
                comm.Connection = New SqlConnection(ConnectionString)
            End If
            DS = MyBase.GetDataSetFromCommand(comm)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' Copy builds a new table with the same schema and rows that belongs to no
                        ' data set, separate from DS, which the Finally block disposes.
                        result = DS.Tables(0).Copy
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAreaThresholdsDT"), ex)
            result = Nothing
            Throw
        Finally
            If comm IsNot Nothing Then
                comm.Dispose()
            End If
            comm = Nothing
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try
        Return result

    End Function


    ' Add, update or delete an area threshold
    Public Function AddUpdateOrDeleteAreaThreshold(ByRef AreaThreshold As AreaThreshold,
                                    ByVal Action As Integer,
                                    ByVal UserName As String) As Boolean

        ' result stays False unless the status row shows no error and @RowCount is above 0.
        Dim result As Boolean
        Dim aComm As SqlCommand = Nothing
        Dim DS As DataSet = Nothing

        Try
            aComm = New SqlCommand("prk.AddUpdateOrDeleteAreaThreshold")
            aComm.CommandType = CommandType.StoredProcedure
            ' ThresholdID goes with every action; Action 3 sends nothing else from the threshold.
            aComm.Parameters.Add(New SqlParameter("@ThresholdID", SqlDbType.Int)).Value = AreaThreshold.ThresholdID
            ' For any other action AreaID is always sent, key and value only when non-empty, and
            ' @PropertyID only when the configured value exceeds 1.
            If (Action <> 3) Then
                aComm.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.NVarChar)).Value = AreaThreshold.AreaID
                If Not String.IsNullOrEmpty(AreaThreshold.ThresholdKey) Then
                    aComm.Parameters.Add(New SqlParameter("@ThresholdKey", SqlDbType.NVarChar)).Value = AreaThreshold.ThresholdKey
                End If
                If Not String.IsNullOrEmpty(AreaThreshold.ThresholdValue) Then
                    aComm.Parameters.Add(New SqlParameter("@ThresholdValue", SqlDbType.Int)).Value = AreaThreshold.ThresholdValue
                End If
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    aComm.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If
            aComm.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' Both outputs are read back after GetDataSetFromCommand has run the procedure.
            aComm.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            aComm.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            aComm.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            DS = GetDataSetFromCommand(aComm)

            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The first row of table 0 is a status row; ErrorNumber 0 means success,
                        ' anything else is logged with its severity, state, procedure, line and
                        ' message and returns False.
                        Dim _errorNumber As Integer = DS.Tables(0).Rows(0)("ErrorNumber")
                        If _errorNumber = 0 Then
                            If aComm.Parameters.Contains("@RowCount") Then
                                ' A zero @RowCount without an error returns False and logs only a
                                ' warning.
                                If aComm.Parameters("@RowCount").Value > 0 Then
                                    result = True
                                    ' With Action 1 the @Identity output is copied into
                                    ' ThresholdID, so a threshold sent with ID 0 comes back
                                    ' carrying the value the procedure produced.
                                    If Action = 1 Then
                                        If aComm.Parameters.Contains("@Identity") Then
                                            AreaThreshold.ThresholdID = aComm.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    result = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            result = False
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                             "AddUpdateOrDeleteTax",
                             DS.Tables(0).Rows(0)("ErrorNumber"),
                             DS.Tables(0).Rows(0)("ErrorSeverity"),
                             DS.Tables(0).Rows(0)("ErrorState"),
                             DS.Tables(0).Rows(0)("ErrorProcedure"),
                             DS.Tables(0).Rows(0)("ErrorLine"),
                             DS.Tables(0).Rows(0)("ErrorMessage")))
                        End If
                    Else
                        ' A missing status row, table or data set returns False after logging;
                        ' only exceptions are rethrown.
                        result = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateAreaThreshold"))
                    End If
                Else
                    result = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateAreaThreshold"))
                End If
            Else
                result = False
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "AddUpdateAreaThreshold"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddUpdateAreaThreshold"), ex)
            result = False
            Throw
        Finally
            If aComm IsNot Nothing Then
                aComm.Dispose()
            End If
            aComm = Nothing
            ' The data set is disposed whatever the outcome, since only a Boolean and the updated
            ' object leave the method.
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        Return result
    End Function

End Class
End Namespace
