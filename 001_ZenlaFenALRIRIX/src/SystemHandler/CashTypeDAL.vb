' Loads the list of cash types through the prk.RetrieveCashTypes stored procedure; the rows are
' mapped by the inherited GenericDALv2(Of CashType) list helper.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Namespace SystemHandler
Public Class CashTypeDAL
    Inherits GenericDALv2(Of CashType)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This method retrieves all available Cash types.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetrieveCashTypes(Optional ByVal conn_string As String = "") As List(Of CashType)
        Dim cmd As SqlClient.SqlCommand

        Try

            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("prk.RetrieveCashTypes")

            cmd.CommandType = CommandType.StoredProcedure

            ' conn_string is passed straight to the helper. On any error the failure is logged and
            ' Nothing is returned, so callers must check for it.
            Return GetListFromCommand(cmd, conn_string)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveCashTypes"), ex)
            Return Nothing
        Finally

            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing

        End Try

    End Function
End Class
End Namespace
