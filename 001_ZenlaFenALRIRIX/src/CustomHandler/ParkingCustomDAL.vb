Namespace CustomHandler
    ''' <summary>
    ''' Data access for the custom fields kept beside a parking transaction (prk schema). TicketsDAL
    ''' saves a ticket's custom fields through it after the ticket itself.
    ''' </summary>
    Public Class ParkingCustomDAL
        Inherits GenericDALv2(Of ParkingCustom)

#Region "Methods"
        ''' <summary>
        ''' Runs prk.AddUpdateOrDeleteParkingCustom for ParkingCustom.ParkingTransID, on the caller's
        ''' connection when one is given, else on ConnectionString or the default. Action 3 sends
        ''' only the key. Returns True only when the procedure reports ErrorNumber 0 and a row
        ''' count above 0; exceptions are logged and give False.
        ''' </summary>
        Public Function AddUpdateOrDeleteParkingCustom(ByVal ParkingCustom As ParkingCustom, ByVal Action As Integer, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal ConnectionString As String = "") As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("prk.AddUpdateOrDeleteParkingCustom", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingCustom.ParkingTransID
                If Action <> 3 Then
                    ' Array position sets the parameter name: index i goes to @CustomField{i}. For
                    ' example, CustomField4 sits at index 4 and is sent as @CustomField4.
                    ' Reordering this array would store values under the wrong field names.
                    Dim fields() As String = {ParkingCustom.CustomField0, ParkingCustom.CustomField1, ParkingCustom.CustomField2, ParkingCustom.CustomField3,
                                              ParkingCustom.CustomField4, ParkingCustom.CustomField5, ParkingCustom.CustomField6, ParkingCustom.CustomField7,
                                              ParkingCustom.CustomField8, ParkingCustom.CustomField9, ParkingCustom.CustomField10}
                    For i As Integer = 0 To fields.Length - 1
                        cmd.Parameters.Add(New SqlParameter("@CustomField" & i, SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(fields(i))
                    Next
                    ' A parameter whose Value is Nothing counts as not supplied, so a missing
                    ' binary field is mapped to DBNull to send NULL instead.
                    cmd.Parameters.Add(New SqlParameter("@CustomBinaryField0", SqlDbType.VarBinary)).Value = If(ParkingCustom.CustomBinaryField0, CObj(DBNull.Value))
                    cmd.Parameters.Add(New SqlParameter("@CashCardNumber", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(ParkingCustom.CashCardNumber)
                    cmd.Parameters.Add(New SqlParameter("@CheckNumber", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(ParkingCustom.CheckNumber)
                    cmd.Parameters.Add(New SqlParameter("@PatronID", SqlDbType.NVarChar)).Value = DBHelper.CheckSqlString(ParkingCustom.PatronID)
                    cmd.Parameters.Add(New SqlParameter("@PickupAssignmentDateTime", SqlDbType.DateTime)).Value = DBHelper.CheckSqlDateTime(ParkingCustom.PickupAssignmentDateTime)
                    cmd.Parameters.Add(New SqlParameter("@PickupCreateDateTime", SqlDbType.DateTime)).Value = DBHelper.CheckSqlDateTime(ParkingCustom.PickupCreateDateTime)
                    cmd.Parameters.Add(New SqlParameter("@PickupDateTime", SqlDbType.DateTime)).Value = DBHelper.CheckSqlDateTime(ParkingCustom.PickupDateTime)
                End If
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' This output value is only filled once GetDataSetFromCommand has run the command,
                ' which is why it is read after the call.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                ds = GetDataSetFromCommand(cmd, ConnectionString)
                ' The procedure's outcome is taken from the first row of its first result set. If
                ' that table or row is missing, or ds is Nothing, an exception is thrown and the
                ' Catch turns it into False.
                If CInt(ds.Tables(0).Rows(0)("ErrorNumber")) <> 0 Then
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteParkingCustom)}, ParkingCustomDAL. Message:{ds.Tables(0).Rows(0)("ErrorMessage")}")
                    Return False
                End If
                ' An update or delete that matches no row lands here and returns False even though
                ' SQL reported no error. If the procedure leaves @RowCount unset, CInt on DBNull
                ' throws and the result is also False.
                If CInt(cmd.Parameters("@RowCount").Value) = 0 Then
                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                    Return False
                End If
                Return True
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteParkingCustom)}, ParkingCustomDAL", ex)
                Return False
            Finally
                ' Finally runs after every Return above as well, so the data set and command are
                ' released on each outcome.
                If ds IsNot Nothing Then ds.Dispose()
                If cmd IsNot Nothing Then cmd.Dispose()
            End Try
        End Function
#End Region

    End Class
End Namespace
