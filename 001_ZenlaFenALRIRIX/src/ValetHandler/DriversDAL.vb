Namespace ValetHandler
    ''' <summary>
    ''' Data access for drivers (val schema). ContractParkerDAL saves a parker's driver through it
    ''' on the parker's own connection and transaction.
    ''' </summary>
    Public Class DriversDAL
        Inherits GenericDALv2(Of Driver)

#Region "Methods"
        ''' <summary>
        ''' Runs val.AddUpdateOrDeleteDriver. Returns True only when the procedure reports
        ''' ErrorNumber 0 and a row count above 0; a non-zero ErrorNumber is handed back in ErrorID.
        ''' On Action 1 the new DriverID is written back into Driver. Exceptions are logged and
        ''' rethrown, so the caller's transaction can roll back.
        ''' </summary>
        Public Function AddUpdateOrDeleteDriver(ByRef Driver As Driver, ByVal Action As Integer, ByVal UserName As String, ByRef ErrorID As Integer, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal trans As SqlTransaction = Nothing) As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("val.AddUpdateOrDeleteDriver", conn, trans)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@DriverID", SqlDbType.BigInt)).Value = Driver.DriverID
                If Action <> 3 Then
                    cmd.Parameters.Add(New SqlParameter("@VehicleID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(Driver.VehicleID)
                    cmd.Parameters.Add(New SqlParameter("@FirstName", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Driver.FirstName)
                    cmd.Parameters.Add(New SqlParameter("@LastName", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Driver.LastName)
                    cmd.Parameters.Add(New SqlParameter("@PlayerCard", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Driver.PlayerCard)
                    cmd.Parameters.Add(New SqlParameter("@VIPNumber", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Driver.VIPNumber)
                End If
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.BigInt)).Direction = ParameterDirection.Output

                ds = GetDataSetFromCommand(cmd)
                ErrorID = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                If ErrorID <> 0 Then
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDriver)}, DriversDAL. ErrorNumber:{ErrorID}, Message:{ds.Tables(0).Rows(0)("ErrorMessage")}")
                    Return False
                End If
                If CInt(cmd.Parameters("@RowCount").Value) = 0 Then
                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                    Return False
                End If
                If Action = 1 Then Driver.DriverID = CInt(cmd.Parameters("@Identity").Value)
                Return True
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDriver)}, DriversDAL", ex)
                Throw
            Finally
                If ds IsNot Nothing Then ds.Dispose()
                If cmd IsNot Nothing Then cmd.Dispose()
            End Try
        End Function
#End Region

    End Class
End Namespace
