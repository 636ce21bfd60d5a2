' Loads service status rows through one stored procedure as a list, either all of them or the one
' with a given ID.
Imports System.data.sqlclient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Namespace SystemHandler
  Public Class ServiceStatusDAL
    Inherits GenericDALv2(Of ServiceStatus)

    Public Sub New()

    End Sub

    Public Function RetrieveServiceStatus(Optional ServiceStatusID As Integer = -1) As List(Of ServiceStatus)
      Dim cmd As SqlCommand = Nothing
      Try
        cmd = New SqlCommand("syst.RetrieveServiceStatus")
        cmd.CommandType = CommandType.StoredProcedure
        ' The default of -1 leaves the ID filter off, so every row is returned.
        If Not ServiceStatusID = -1 Then
          cmd.Parameters.Add(New SqlParameter("@ServiceStatusID", SqlDbType.Int)).Value = ServiceStatusID
        End If


        Return MyBase.GetListFromCommand(cmd)

      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetreiveServiceStatus"), ex)
        ' Unlike the other lookups in these files, the exception is logged and rethrown with its
        ' stack trace, so callers must handle failures.
        Throw
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
      End Try
    End Function


  End Class
End Namespace
