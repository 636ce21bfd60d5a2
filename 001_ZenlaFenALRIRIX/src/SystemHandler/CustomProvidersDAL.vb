' Reads the default custom providers from the syst.RetrieveDefaultCustomProviders stored procedure
' and maps each row to a CustomProviderItem. A caller can pass its own connection, which is opened
' if closed but is left open afterwards. Otherwise a private connection on the default connection
' string is used and then disposed. Errors are logged and swallowed, so callers get a list that
' may be empty or only partly filled.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Namespace SystemHandler
    Public Class CustomProvidersDAL
        Inherits GenericDALv2(Of Application)

        ' Log variable defined in GenericDALv2	

        Public Function RetrieveDefaultCustomProviders(Optional conn As System.Data.SqlClient.SqlConnection = Nothing) As List(Of BRAMEVEX_Objects.CustomProviderItem)
            Dim comm As System.Data.SqlClient.SqlCommand = Nothing
            ' Created on every call, even when the caller supplies conn, so the Finally block can
            ' dispose it without checking which connection was used.
            Dim tmpConn As System.Data.SqlClient.SqlConnection = Nothing
            Dim dr As System.Data.SqlClient.SqlDataReader = Nothing

            Dim customProviders As New List(Of BRAMEVEX_Objects.CustomProviderItem)

            Try
                comm = New System.Data.SqlClient.SqlCommand("syst.RetrieveDefaultCustomProviders")
                comm.CommandType = System.Data.CommandType.StoredProcedure
                tmpConn = New System.Data.SqlClient.SqlConnection(CommonUtilities.ConnectionHelper.DefaultConnectionString)

                ' The caller's connection is used as it is, and the default string is filled in
                ' only when its connection string is empty. It is opened only if closed and is
                ' never closed here, so the caller keeps ownership of it.
                If Not conn Is Nothing Then
                    If String.IsNullOrEmpty(conn.ConnectionString) Then
                        conn.ConnectionString = CommonUtilities.ConnectionHelper.DefaultConnectionString
                    End If
                    comm.Connection = conn
                    If comm.Connection.State = ConnectionState.Closed Then
                        comm.Connection.Open()
                    End If
                Else
                    comm.Connection = tmpConn
                    If tmpConn.State = ConnectionState.Closed Then
                        tmpConn.Open()
                    End If
                End If

                dr = comm.ExecuteReader()
                Dim customProvider As BRAMEVEX_Objects.CustomProviderItem
                While dr.Read
                    customProvider = New BRAMEVEX_Objects.CustomProviderItem
                    ' Columns are read by position: ID, name and default flag. The second
                    ' arguments (-1, an empty string and False) are the fallbacks handed to
                    ' DBHelper.
                    customProvider.CustomProviderID = DBHelper.ToInt32(dr(0), -1)
                    customProvider.CustomName = DBHelper.ToString(dr(1), String.Empty)
                    customProvider.IsDefault = DBHelper.ToBool(dr(2), False)
                    customProviders.Add(customProvider)
                End While
                dr.Close()
                dr.Dispose()
                dr = Nothing
                ' Closing tmpConn does not touch a caller-supplied conn, which stays open after
                ' the method returns.
                tmpConn.Close()
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDefaultCustomProviders) & "()"}, SystemHandler.", ex)
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
                If tmpConn IsNot Nothing Then
                    tmpConn.Dispose()
                End If
                If comm IsNot Nothing Then
                    comm.Dispose()
                End If
                comm = Nothing
            End Try
            Return customProviders
        End Function

    End Class
End Namespace
