' Fetches the fronting employees of one parking area through the prk.RetrieveFrontingEmployees
' stored procedure. Results map into FrontingEmployee objects via the inherited
' GetListFromCommand. Errors are logged and rethrown, and the command is disposed in Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class FrontingEmployeeDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.FrontingEmployee)

    ''' <summary>
    ''' AreaID is always sent. EmployeeID of -1 omits the employee filter. GreaterBalance and
    ''' NotOnBreak are always sent as bits, so their False defaults reach the procedure explicitly
    ''' rather than being left off.
    ''' </summary>
    Public Function RetrieveFrontingEmployees(ByVal AreaID As Integer, Optional ByVal EmployeeID As Integer = -1,
                                              Optional ByVal GreaterBalance As Boolean = False,
                                              Optional ByVal NotOnBreak As Boolean = False) As List(Of FrontingEmployee)
        Dim cmd As SqlCommand

        Try
            cmd = New SqlCommand("prk.RetrieveFrontingEmployees")
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID
            If EmployeeID <> -1 Then cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID
            cmd.Parameters.Add(New SqlParameter("@GreaterBalance", SqlDbType.Bit)).Value = GreaterBalance
            cmd.Parameters.Add(New SqlParameter("@NotOnBreak", SqlDbType.Bit)).Value = NotOnBreak

            ' As in the fronting area write, PropertyID is read from configuration with fallback
            ' "1" and added only when greater than 1.
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            Return Me.GetListFromCommand(cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveFrontingEmployees"), ex)
            RetrieveFrontingEmployees = Nothing
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try
    End Function
End Class
End Namespace
