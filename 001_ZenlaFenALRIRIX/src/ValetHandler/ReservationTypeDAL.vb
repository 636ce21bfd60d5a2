' Looks up a single reservation type by one of three keys: type ID, prefix or service vendor ID.
' All three use the same res.RetrieveReservationType stored procedure, with only the matching
' filter parameter set. Each lookup accepts a connection, a connection string or neither, converts
' the first result table with ConvertToList and returns its first element. No rows or any
' exception give Nothing, and errors are logged under the class and method name found by
' reflection.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities.ConnectionHelper
Namespace ValetHandler
    Public Class ReservationTypeDAL
        Inherits GenericDALv2(Of Reservation)
        Public Sub New()
            MyBase.New()
        End Sub

        Public Function RetrieveReservationTypeByTypeID(ReservationTypeID As Long, Optional ByVal conn As SqlClient.SqlConnection = Nothing, Optional ConnectionString As String = "") As ReservationType
            Dim _reservation_type As ReservationType = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlClient.SqlCommand("res.RetrieveReservationType")
                cmd.CommandType = CommandType.StoredProcedure
                If Not conn Is Nothing Then
                    cmd.Connection = conn
                End If
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ReservationTypeID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(ReservationTypeID)

                ' The command is bound to conn whenever one is given. A non-empty ConnectionString
                ' also selects the GetDataSetFromCommand overload that takes it; otherwise the
                ' single-argument overload is used.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    ds = Me.GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    ds = Me.GetDataSetFromCommand(cmd)
                End If

                ' AndAlso short-circuits, so Tables(0) is indexed and converted only when a row
                ' exists. ConvertToList converts the whole table even though only element 0 is
                ' used.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    _reservation_type = (ConvertToList(Of ReservationType)(ds.Tables(0)))(0)
                End If
            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType().FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                _reservation_type = Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                ' The data set and command are disposed in Finally, so they are released on both
                ' the success path and the error path.
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If
                ds = Nothing
            End Try
            Return _reservation_type
        End Function

        ''' <summary>
        ''' The prefix is trimmed before it is sent, so " VIP " and "VIP" look up the same type. A
        ''' Nothing prefix throws on Trim inside the Try, and the method returns Nothing.
        ''' </summary>
        Public Function RetrieveReservationTypeByPrefix(ReservationPrefix As String, Optional ByVal conn As SqlClient.SqlConnection = Nothing, Optional ConnectionString As String = "") As ReservationType
            Dim _reservation_type As ReservationType = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlClient.SqlCommand("res.RetrieveReservationType")
                cmd.CommandType = CommandType.StoredProcedure
                If Not conn Is Nothing Then
                    cmd.Connection = conn
                End If
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ReservationPrefix", SqlDbType.NVarChar, 20)).Value = DBHelper.CheckSqlString(ReservationPrefix.Trim)

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    ds = Me.GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    ds = Me.GetDataSetFromCommand(cmd)
                End If

                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    _reservation_type = (ConvertToList(Of ReservationType)(ds.Tables(0)))(0)
                End If
            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType().FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                _reservation_type = Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If
                ds = Nothing
            End Try
            Return _reservation_type
        End Function
        Public Function RetrieveReservationTypeByServiceVendorID(ServiceVendorID As Long, Optional ByVal conn As SqlClient.SqlConnection = Nothing, Optional ConnectionString As String = "") As ReservationType
            Dim _reservation_type As ReservationType = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlClient.SqlCommand("res.RetrieveReservationType")
                cmd.CommandType = CommandType.StoredProcedure
                If Not conn Is Nothing Then
                    cmd.Connection = conn
                End If
                ' The vendor ID arrives as a Long but is sent as an Int parameter through
                ' DBHelper.CheckSqlInt.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ServiceVendorID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(ServiceVendorID)

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    ds = Me.GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    ds = Me.GetDataSetFromCommand(cmd)
                End If

                ' Follows the same first-row rule as the other lookups. A vendor with no matching
                ' type gives Nothing, which callers cannot tell apart from a failed call.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    _reservation_type = (ConvertToList(Of ReservationType)(ds.Tables(0)))(0)
                End If
            Catch ex As Exception
                _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType().FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
                _reservation_type = Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If
                ds = Nothing
            End Try
            Return _reservation_type
        End Function

    End Class
End Namespace
