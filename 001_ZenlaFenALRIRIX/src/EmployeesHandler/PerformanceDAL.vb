Imports CommonUtilities

Namespace EmployeesHandler
Public Class PerformanceDAL : Inherits GenericDALv2(Of BRAMEVEX_Objects.EmployeePerformance)

#Region "Public Methods"

    Public Function GetParkedVehiclesByHour() As List(Of BRAMEVEX_Objects.EmployeePerformance)

        ' Declared outside Try so Finally can reach it; if construction throws, Cmd is still
        ' Nothing and the Dispose is skipped.
        Dim Cmd As SqlClient.SqlCommand

        Try

            Cmd = New SqlClient.SqlCommand("val.GetParkedVehiclesByHour")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Clear()
            ' Read from config on every call with a default of 1; a non-numeric value makes CInt
            ' throw, so the method logs and returns Nothing.
            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))

            ' Only values above 1 add the filter; 1 or less sends no @PropertyID.
            If _PropertyID > 1 Then Cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            ' Finally still runs after this Return, so the command is disposed once
            ' GetListFromCommand has built the list.
            Return GetListFromCommand(Cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.", "RetreiveParkedVehiclesByHour"), ex)
            ' Returns Nothing, not an empty list, on any error.
            Return Nothing
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same flow as GetParkedVehiclesByHour, including the PropertyID rule, but it calls the
    ''' retrieved-vehicles procedure.
    ''' </summary>
    Public Function GetRetrievedVehiclesByHour() As List(Of BRAMEVEX_Objects.EmployeePerformance)

        Dim Cmd As SqlClient.SqlCommand

        Try

            Cmd = New SqlClient.SqlCommand("val.GetRetrievedVehiclesByHour")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Clear()
            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))

            ' With PropertyID 3 the procedure gets @PropertyID = 3; with the default 1 it gets no
            ' parameter.
            If _PropertyID > 1 Then Cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            Return GetListFromCommand(Cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.", "GetRetrievedVehiclesByHour"), ex)
            ' Callers must check for Nothing, as in the other two methods.
            Return Nothing
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The location IDs arrive as one string and go to the procedure unchanged; omitting the
    ''' argument sends "-1".
    ''' </summary>
    Public Function GetEmployeePerfomance(Optional RequestOrArrivalLocationIds As String = "-1") As List(Of BRAMEVEX_Objects.EmployeePerformance)

        Dim Cmd As SqlClient.SqlCommand

        Try

            Cmd = New SqlClient.SqlCommand("prk.RetrieveEmployeePerformance")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Clear()

            ' Always sent, even at the -1 default, unlike @PropertyID.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RequestLocationIDs", SqlDbType.NVarChar)).Value = RequestOrArrivalLocationIds

            ' This is read after @RequestLocationIDs is added, so a bad config value throws with
            ' the command partly built; Finally still disposes it.
            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))

            If _PropertyID > 1 Then Cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            Return GetListFromCommand(Cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.", "GetRetrievedVehiclesByHour"), ex)
            Return Nothing
        Finally
            ' Disposal and clearing match the other methods.
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Cmd = Nothing
        End Try

    End Function

#End Region

End Class
End Namespace
