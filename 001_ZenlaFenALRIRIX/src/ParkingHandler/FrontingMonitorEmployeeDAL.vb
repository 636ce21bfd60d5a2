Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class FrontingMonitorEmployeeDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.FrontingMonitorEmployee)

    Public Function RetrieveFrontingMonitorEmployees(ByVal AreaID As Integer, Optional ByVal EmployeeID As Integer = -1,
                                              Optional ByVal GreaterBalance As Boolean = False,
                                              Optional ByVal NotOnBreak As Boolean = False, Optional ByVal ForMonitor As Boolean = False) As List(Of FrontingMonitorEmployee)
        Dim cmd As SqlCommand

        Try
            cmd = New SqlCommand("prk.RetrieveFrontingEmployees")
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID
            If EmployeeID <> -1 Then cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID
            cmd.Parameters.Add(New SqlParameter("@GreaterBalance", SqlDbType.Bit)).Value = GreaterBalance
            cmd.Parameters.Add(New SqlParameter("@NotOnBreak", SqlDbType.Bit)).Value = NotOnBreak
            ' Always sent, False by default, so the procedure must accept @ForMonitor on every
            ' call from here.
            cmd.Parameters.Add(New SqlParameter("@ForMonitor", SqlDbType.Bit)).Value = ForMonitor

            ' A setting of 1 or a missing setting sends no @PropertyID.
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            ' The Finally block still runs after this Return, so the command is disposed once the
            ' list has been built.
            Return Me.GetListFromCommand(cmd)

        Catch ex As Exception
            ' Logged and rethrown. The Nothing assignment never reaches the caller, because Throw
            ' ends the function.
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveFrontingMonitorEmployees"), ex)
            RetrieveFrontingMonitorEmployees = Nothing
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try
    End Function
End Class
End Namespace
