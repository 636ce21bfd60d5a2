' Reads and writes a per-employee valet app preference through two stored procedures. Each method
' builds a SqlCommand and hands it to the inherited command helpers, which execute it and map the
' result. Both methods log any failure and rethrow it. Both dispose their command in Finally, so
' it is released on every path.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace SystemHandler
Public Class PreferencesDAL
    Inherits GenericDALv2(Of ValetAppPreference)
    Public Function RetrievePreference(Optional ByVal EmployeeID As Integer = -1) As ValetAppPreference
        Dim Command As SqlCommand = Nothing

        Try
            Command = New SqlCommand("syst.RetrieveValetAppPrefs")
            Command.CommandType = CommandType.StoredProcedure

            ' -1 means no employee, so the @EmployeeID parameter is left off entirely instead of
            ' being sent. For example, RetrievePreference() sends no parameters, while
            ' RetrievePreference(42) sends @EmployeeID=42.
            If Not (EmployeeID = -1) Then
                Command.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID
            End If

            Return GetItemFromCommand(Of ValetAppPreference)(Command)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrievePreference"), ex)
            RetrievePreference = Nothing
            Throw
        Finally
            If Not (Command Is Nothing) Then
                Command.Dispose()
            End If
            Command = Nothing
        End Try
    End Function
    Public Function SetPreference(ByVal EmployeeID As Integer, ByVal Preference As String) As String
        Dim Command As SqlCommand = Nothing

        SetPreference = ""
        Try
            Command = New SqlCommand("syst.SetValetAppPrefs")
            Command.CommandType = CommandType.StoredProcedure

            Command.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID
            Command.Parameters.Add(New SqlParameter("@Preference", SqlDbType.NVarChar)).Value = Preference

            ' The single value returned by the procedure becomes the method result. The preference
            ' text is sent as NVarChar with no explicit size.
            Return GetValueFromCommand(Command)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "SetPreference"), ex)
            SetPreference = Nothing
            Throw
        Finally
            If Not (Command Is Nothing) Then
                Command.Dispose()
            End If
            Command = Nothing
        End Try
    End Function
End Class
End Namespace
