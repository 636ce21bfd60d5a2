' Reads snapshot records for one data stream and location through [icd].[RetrieveSnapshots],
' filtered by a date range, a day of week and a time window, and turns the first result table into
' Snapshot objects. Errors are logged and rethrown, and the command and dataset are disposed in
' Finally.
#Region " Imports "

Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

#End Region

Namespace ICDataFlowHandler
    Public Class SnapshotDAL
        Inherits GenericDALv2(Of Snapshot)

#Region " Public Methods "
        ''' <summary>
        ''' All seven filters are always sent, with no sentinel for "not supplied", so the caller
        ''' must give real values for each. No rows yields an empty list, not Nothing.
        ''' </summary>
        Public Function RetrieveSnapshots(DatastreamID As Integer, LocationID As Integer, StartDateTime As DateTime, EndDateTime As DateTime, DayOfWeek As Integer, StartTime As String, EndTime As String) As List(Of Snapshot)
            Dim s As New List(Of Snapshot)
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("[icd].[RetrieveSnapshots]")
                'sizes and Datatypes must match stored procedures parameters' sizes and datatypes.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@DatastreamID", SqlDbType.Int)).Value = DatastreamID
                cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
                cmd.Parameters.Add(New SqlParameter("@StartDateTime", SqlDbType.DateTime)).Value = StartDateTime
                cmd.Parameters.Add(New SqlParameter("@EndDateTime", SqlDbType.DateTime)).Value = EndDateTime
                cmd.Parameters.Add(New SqlParameter("@DayOfWeek", SqlDbType.Int)).Value = DayOfWeek
                ' StartTime and EndTime go to the procedure as text, so their format is whatever
                ' the procedure expects.
                cmd.Parameters.Add(New SqlParameter("@StartTime", SqlDbType.NVarChar)).Value = StartTime
                cmd.Parameters.Add(New SqlParameter("@EndTime", SqlDbType.NVarChar)).Value = EndTime
                ds = GetDataSetFromCommand(cmd)
                'check if return dataset is null or tables=0, if so no need to do anything
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        s = ConnectionHelper.ConvertToList(Of Snapshot)(ds.Tables(0))
                    End If
                End If
            Catch ex As Exception
                ' Rethrowing after logging means a failure never surfaces as a Nothing result.
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetrieveSnapshots"), ex)
                s = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return s
        End Function
#End Region


    End Class

End Namespace
