' Reads country codes from the syst.[RetrieveCountry_Codes] stored procedure, either the whole set
' or the one matching an ISO code. Both methods pass the command and an optional connection string
' to the inherited GetListFromCommand, which returns them as a List(Of CountryCode). Both dispose
' the command in Finally.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities.ConnectionHelper

Namespace SystemHandler
    Public Class CountryCodeDAL
        Inherits CommonUtilities.GenericDALv2(Of CountryCode)
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Returns Nothing instead of a list if the call throws; the error is logged and not
        ''' rethrown.
        ''' </summary>
        Public Function RetrieveCountryCodes(Optional ByVal conn_string As String = "") As List(Of CountryCode)
            Dim cmd As SqlClient.SqlCommand
            Try
                cmd = New SqlClient.SqlCommand("syst.[RetrieveCountry_Codes]")
                cmd.CommandType = CommandType.StoredProcedure
                RetrieveCountryCodes = Me.GetListFromCommand(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveCountryCodes"), ex)
                RetrieveCountryCodes = Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function

        Public Function RetrieveCountryCode(ByVal ISO As String, Optional ByVal conn_string As String = "") As CountryCode
            Dim cmd As SqlClient.SqlCommand
            Dim l As List(Of CountryCode)
            Try
                cmd = New SqlClient.SqlCommand("syst.[RetrieveCountry_Codes]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add("@ISO", SqlDbType.NVarChar, 3).Value = ISO
                l = Me.GetListFromCommand(cmd, conn_string)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveCountryCodes"), ex)
                l = Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            If Not l Is Nothing Then
                If l.Count > 0 Then
                    Return l(0)
                Else
                    Return Nothing
                End If
            End If
        End Function


    End Class
End Namespace
