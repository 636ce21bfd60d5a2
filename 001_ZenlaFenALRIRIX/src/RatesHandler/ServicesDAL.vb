Namespace RatesHandler
    ''' <summary>
    ''' Data access for the extra services (wash, fuel, ...) booked on a ticket. TicketsDAL saves a
    ''' ticket's services through it after the ticket itself.
    ''' </summary>
    Public Class ServicesDAL
        Inherits GenericDALv2(Of TicketServiceInformation)

#Region "Methods"
        ''' <summary>
        ''' Replaces the services of the parking transaction with the given list: prk.UpdateTicketServices
        ''' receives them as a table of ServiceID and IsPrebooked. Returns True when the procedure
        ''' reports ErrorNumber 0; exceptions are logged and rethrown.
        ''' </summary>
        Public Function UpdateTicketServices(ByVal ParkingTransID As Long, ByVal Services As List(Of TicketServiceInformation), Optional ByVal ConnectionString As String = "") As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                Dim table As New DataTable()
                table.Columns.Add("ServiceID", GetType(Integer))
                table.Columns.Add("IsPrebooked", GetType(Boolean))
                For Each service As TicketServiceInformation In Services
                    table.Rows.Add(service.ServiceID, service.IsPrebooked)
                Next
                cmd = New SqlCommand("prk.UpdateTicketServices")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID
                cmd.Parameters.Add(New SqlParameter("@Services", SqlDbType.Structured)).Value = table

                ds = GetDataSetFromCommand(cmd, ConnectionString)
                If CInt(ds.Tables(0).Rows(0)("ErrorNumber")) <> 0 Then
                    _log.Error($"An error ocurred on method {NameOf(UpdateTicketServices)}, ServicesDAL. Message:{ds.Tables(0).Rows(0)("ErrorMessage")}")
                    Return False
                End If
                Return True
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(UpdateTicketServices)}, ServicesDAL", ex)
                Throw
            Finally
                If ds IsNot Nothing Then ds.Dispose()
                If cmd IsNot Nothing Then cmd.Dispose()
            End Try
        End Function
#End Region

    End Class
End Namespace
