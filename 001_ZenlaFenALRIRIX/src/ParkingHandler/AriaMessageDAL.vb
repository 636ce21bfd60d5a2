' Loads Aria messages through the prk.RetrieveAriaMessages stored procedure and maps the rows with
' the inherited GetListFromCommand, logging and rethrowing any exception and disposing the command
' in Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class AriaMessageDAL
    Inherits GenericDALv2(Of AriaMessage)
    ' Gather Aria messages for a property
    Public Function RetrieveAriaMessages(Optional ByVal MessageID As Integer = -1, Optional ByVal LaneType As String = "") As List(Of AriaMessage)
        Dim comm As SqlCommand = Nothing
        Dim result As List(Of AriaMessage)
        Try
            comm = New SqlCommand("prk.RetrieveAriaMessages")
            comm.CommandType = CommandType.StoredProcedure
            ' MessageID -1 omits @MessageID; @PropertyID is sent only when configuration gives a
            ' value above 1.
            If MessageID <> -1 Then
                comm.Parameters.Add(New SqlParameter("@MessageID", SqlDbType.Int)).Value = MessageID
            End If
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                comm.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' @LaneType is sent on every call, as an empty string when no lane type is given.
            comm.Parameters.Add(New SqlParameter("@LaneType", SqlDbType.NVarChar)).Value = LaneType
            result = GetListFromCommand(comm)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAriaMessages"), ex)
            result = Nothing
            Throw
        Finally
            If comm IsNot Nothing Then
                comm.Dispose()
            End If
            comm = Nothing
        End Try
        Return result
    End Function

End Class
End Namespace
