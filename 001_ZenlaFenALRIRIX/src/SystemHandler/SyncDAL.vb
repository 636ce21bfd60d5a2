' Data access for a sync process. Each public method wraps one stored procedure or SQL text in a
' SqlCommand, runs it through the inherited GetDataSetFromCommand or GetValueFromCommand, and
' disposes the command in Finally. An optional connection is attached to the command only when one
' is given. Exceptions are logged and swallowed: Boolean methods report failure as False, while
' DataSet methods return whatever dataset they hold at that point. RetrieveSyncTables names the
' returned tables from an index table, and LoadSync and UpdateSyncRecordsFromCentral send
' table-valued parameters to the database.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace SystemHandler

    Public Class SyncDAL
        Inherits GenericDALv2(Of ServiceConfiguration)


        ''' <summary>
        ''' TotalSyncRows is ByRef and is reset to 0 only when the dataset has tables. When ds is
        ''' Nothing or has no tables, the caller's value is left as it was passed in.
        ''' </summary>
        Public Function RetrieveSyncTables(ByRef TotalSyncRows As Integer, Optional UpdateSync As Boolean = False, Optional conn As SqlClient.SqlConnection = Nothing) As DataSet
            _log.Info($"Begin {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet
            Dim result As Boolean

            Try
                cmd = New SqlClient.SqlCommand("[syst].[RetrieveSyncTables]")
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UpdateSync", SqlDbType.Bit)).Value = UpdateSync
                cmd.CommandType = CommandType.StoredProcedure
                ' The 200-second timeout replaces the SqlCommand default of 30 seconds.
                cmd.CommandTimeout = 200
                If UpdateSync Then
                    _log.Info("UpdateSync = True.")
                Else
                    _log.Info("UpdateSync = False.")
                End If

                ' Without conn, the command carries no connection into GetDataSetFromCommand.
                If Not conn Is Nothing Then cmd.Connection = conn

                ds = Me.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then

                        ' i walks the rows of the index table, whose first column is TableName and
                        ' which lists the names of the data tables in result order.
                        Dim i As Integer = 0
                        TotalSyncRows = 0

                        For Each dt As DataTable In ds.Tables
                            ' The index table itself is skipped and not counted. Example: an index
                            ' table with rows Orders and Items, followed by tables of 5 and 3
                            ' rows, names those tables Orders and Items and sets TotalSyncRows to
                            ' 8.
                            If Not dt.Columns(0).ColumnName.Equals("TableName") Then
                                dt.TableName = ds.Tables(0).Rows(i)(0).ToString()
                                TotalSyncRows += dt.Rows.Count
                                i += 1
                            End If
                        Next

                    Else
                        _log.Info("ds.Tables.Count = 0 .")
                    End If
                Else
                    _log.Info("ds Is Nothing.")
                End If

                If TotalSyncRows = 0 Then
                    _log.Info("TotalSyncRows = 0.")
                Else
                    _log.Info("TotalSyncRows = 0.")
                End If
            Catch ex As Exception
                _log.[Error]($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}", ex)
                result = False
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            _log.Info($"End {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            ' ds is Nothing if the exception happened before GetDataSetFromCommand returned.
            Return ds
        End Function


        ''' <summary>
        ''' Runs SqlStatement as plain text and reports the outcome through the return value and
        ''' MsgError: True with MsgError emptied, or False with the exception message. Any rows
        ''' returned are discarded along with the dataset.
        ''' </summary>
        Public Function ExecuteStatement(SqlStatement As String, ByRef MsgError As String, Optional conn As SqlClient.SqlConnection = Nothing) As Boolean

            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet

            Try

                cmd = New SqlClient.SqlCommand(SqlStatement)
                If Not conn Is Nothing Then cmd.Connection = conn
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 200
                ds = Me.GetDataSetFromCommand(cmd)

                ExecuteStatement = True
                MsgError = String.Empty

            Catch ex As Exception
                _log.[Error]($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}", ex)
                ExecuteStatement = False
                MsgError = ex.Message

            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
                If Not ds Is Nothing Then ds.Dispose()
                ds = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns True once ov.RemoveDuplicateRecords completes for the ClientID sent as NVarChar,
        ''' and False after a logged exception. Any result rows are disposed unread.
        ''' </summary>
        Public Function RemoveDuplicateRecords(ClientID As String, Optional conn As SqlClient.SqlConnection = Nothing) As Boolean

            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlClient.SqlCommand("ov.RemoveDuplicateRecords")
                If Not conn Is Nothing Then cmd.Connection = conn
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ClientID", SqlDbType.NVarChar)).Value = ClientID
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 200
                ds = Me.GetDataSetFromCommand(cmd)

                RemoveDuplicateRecords = True

            Catch ex As Exception
                _log.[Error]($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}", ex)
                RemoveDuplicateRecords = False

            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
                If Not ds Is Nothing Then ds.Dispose()
                ds = Nothing
            End Try

        End Function

        Public Function RetrieveTableSyncsDataMining(Optional UpdateSync As Boolean = False, Optional conn As SqlClient.SqlConnection = Nothing) As DataSet

            _log.Info($"Begin {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            Dim cmd As SqlClient.SqlCommand
            ' Because ds starts as an empty DataSet, a failure before GetDataSetFromCommand
            ' assigns it still returns a non-Nothing, empty dataset.
            Dim ds As DataSet = New DataSet
            Dim result As Boolean
            Try
                cmd = New SqlClient.SqlCommand("[val].[RetrieveTableSyncs]")

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 200

                If Not conn Is Nothing Then cmd.Connection = conn
                ds = Me.GetDataSetFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}", ex)
                result = False
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            _log.Info($"End {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            Return ds
        End Function

        Public Function LoadSync(table As DataTable, Optional conn As SqlClient.SqlConnection = Nothing) As DataSet
            _log.Info($"Begin {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet = New DataSet
            Dim result As Boolean
            Try
                cmd = New SqlClient.SqlCommand("[dbo].[LoadSync]")
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LoadRecords", SqlDbType.Structured)).Value = table
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 10000

                If Not conn Is Nothing Then cmd.Connection = conn
                ds = Me.GetDataSetFromCommand(cmd)

            Catch ex As Exception
                _log.[Error]($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}", ex)
                result = False
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            _log.Info($"End {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            Return ds
        End Function

        Public Function UpdateSyncRecordsFromCentral(ds As DataSet, Optional conn As SqlClient.SqlConnection = Nothing) As Boolean
            _log.Info($"Begin {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
            Dim cmd As SqlClient.SqlCommand
            Try
                cmd = New SqlClient.SqlCommand("[dbo].[UpdateSyncRecords]")
                ' Only the first table of ds is sent. A ds that is Nothing or has no tables throws
                ' here, and the method returns False.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UpdateSyncRecords", SqlDbType.Structured)).Value = ds.Tables(0)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 10000

                If Not conn Is Nothing Then cmd.Connection = conn
                ' The scalar from GetValueFromCommand is compared with the string "0", and True
                ' results only when it compares greater. So "0" itself, or any value that orders
                ' before it, yields False.
                If Me.GetValueFromCommand(cmd) > "0" Then
                    UpdateSyncRecordsFromCentral = True
                Else
                    UpdateSyncRecordsFromCentral = False
                End If
            Catch ex As Exception
                _log.[Error]($"{MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}", ex)
                UpdateSyncRecordsFromCentral = False
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
            _log.Info($"End {MethodBase.GetCurrentMethod().ReflectedType.FullName} - {MethodBase.GetCurrentMethod().Name}")
        End Function
    End Class
End Namespace
