Namespace ValetHandler
    ''' <summary>
    ''' Data access for the vehicles on record (val schema). ContractParkerDAL saves a parker's
    ''' vehicle through it on the parker's own connection and transaction.
    ''' </summary>
    Public Class VehicleRequestsDAL
        Inherits GenericDALv2(Of Vehicle)

#Region "Methods"
        ''' <summary>
        ''' Runs val.AddUpdateOrDeleteVehicle. Returns True only when the procedure reports
        ''' ErrorNumber 0 and a row count above 0; otherwise ErrorID and ErrorMessage hold what it
        ''' reported. On Action 1 the new VehicleID is written back into Vehicle. Exceptions are
        ''' logged and rethrown, so the caller's transaction can roll back.
        ''' </summary>
        Public Function AddUpdateOrDeleteVehicle(ByRef Vehicle As Vehicle, ByVal Action As Integer, ByVal aui As AuthenticatedUserInformation, ByRef ErrorID As Integer, ByRef ErrorMessage As String, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal trans As SqlTransaction = Nothing) As Boolean
            ' cmd and ds are declared outside the Try so the Finally block can dispose whichever
            ' of them was created, even when building the command or running it throws.
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                ' With conn left as Nothing, ConnectionHelper.GetDataSetFromCommand gives the
                ' command a connection from the default connection string and closes it after the
                ' call. A caller's open connection stays open, so its transaction can go on.
                cmd = New SqlCommand("val.AddUpdateOrDeleteVehicle", conn, trans)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@VehicleID", SqlDbType.BigInt)).Value = Vehicle.VehicleID
                ' For a delete (Action 3), only the key, the user name and the action are sent;
                ' none of the vehicle's other fields are added.
                If Action <> 3 Then
                    ' The DBHelper checks send unset values as DBNull: empty text becomes NULL,
                    ' and an ID of 0 or less does too, so a MakeID of 0 is sent as NULL rather
                    ' than 0.
                    cmd.Parameters.Add(New SqlParameter("@License", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.License)
                    cmd.Parameters.Add(New SqlParameter("@LicenseStateAbbrev", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.LicenseStateAbbrev)
                    cmd.Parameters.Add(New SqlParameter("@MakeID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.MakeID)
                    cmd.Parameters.Add(New SqlParameter("@ModelID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.ModelID)
                    cmd.Parameters.Add(New SqlParameter("@ColorID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Vehicle.ColorID)
                    cmd.Parameters.Add(New SqlParameter("@VIN", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.VIN)
                    cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(Vehicle.Notes)
                    cmd.Parameters.Add(New SqlParameter("@IsRental", SqlDbType.Bit)).Value = Vehicle.IsRental
                End If
                ' When aui is Nothing, @UserName is not added at all.
                If aui IsNot Nothing Then cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = aui.Username
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.BigInt)).Direction = ParameterDirection.Output

                ds = GetDataSetFromCommand(cmd)
                ' The procedure must return a result set whose first row has an ErrorNumber
                ' column; if it doesn't, this indexing throws and ends in the Catch below.
                ErrorID = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                If ErrorID <> 0 Then
                    ErrorMessage = CStr(ds.Tables(0).Rows(0)("ErrorMessage"))
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteVehicle)}, VehicleRequestsDAL. ErrorNumber:{ErrorID}, Message:{ErrorMessage}")
                    Return False
                End If
                ' Reaching here means ErrorNumber was 0, so a False from this branch leaves
                ' ErrorID at 0 and ErrorMessage unchanged; callers can't use ErrorMessage to
                ' explain it.
                If CInt(cmd.Parameters("@RowCount").Value) = 0 Then
                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                    Return False
                End If
                If Action = 1 Then Vehicle.VehicleID = CInt(cmd.Parameters("@Identity").Value)
                Return True
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteVehicle)}, VehicleRequestsDAL", ex)
                ' A bare Throw rethrows the same exception with its original stack trace.
                Throw
            Finally
                ' This runs on every exit, including both early Return False paths.
                If ds IsNot Nothing Then ds.Dispose()
                If cmd IsNot Nothing Then cmd.Dispose()
            End Try
        End Function
#End Region

    End Class
End Namespace
