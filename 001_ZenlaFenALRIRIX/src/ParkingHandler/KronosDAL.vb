' Loads KronosFileRecord rows for a date string from the prk.RetrieveKronosFileRecords stored
' procedure. The caller can supply an open connection, a connection string, or neither. Unlike the
' other parking data classes, it swallows errors: it logs them and returns Nothing instead of
' rethrowing.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class KronosDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.KronosFileRecord)

    ''' <summary>
    ''' The connection is chosen in order of precedence. A supplied conn is attached to the command;
    ''' otherwise a non-empty ConnectionString uses the string overload; otherwise the base default
    ''' connection is used. If both are given, ConnectionString is ignored.
    ''' </summary>
    Public Function RetrieveKronosFileRecords(ByVal StartDate As String,
                                                Optional ByVal conn As SqlClient.SqlConnection = Nothing,
                                                Optional ByVal ConnectionString As String = "") As List(Of KronosFileRecord)

        Dim cmd As SqlClient.SqlCommand
        Dim _lst As New List(Of KronosFileRecord)

        Try
            cmd = New SqlClient.SqlCommand("prk.RetrieveKronosFileRecords")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            ' The parameter size is 10, so SqlClient cuts any longer StartDate text to its first
            ' 10 characters before sending.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@Date", SqlDbType.NVarChar, 10)).Value = StartDate

            If conn IsNot Nothing Then
                cmd.Connection = conn
                _lst = Me.GetListFromCommand(Of KronosFileRecord)(cmd)
            Else
                If String.IsNullOrEmpty(ConnectionString) Then
                    _lst = Me.GetListFromCommand(Of KronosFileRecord)(cmd)
                Else
                    _lst = Me.GetListFromCommand(Of KronosFileRecord)(cmd, ConnectionString)
                End If

            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveKronosFileRecords"), ex)
            ' Callers get Nothing on failure, not the empty list created at the start, so they
            ' must check for Nothing before iterating.
            _lst = Nothing
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try
        Return _lst
    End Function

End Class
End Namespace
