' Looks up credit card types through two stored procedures: the full list, optionally active only,
' or the single type for a BIN. Rows are mapped to CreditCardType by the inherited list helper,
' and errors are logged and returned as Nothing.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Namespace SystemHandler
  Public Class CreditCardTypeDAL
    Inherits GenericDALv2(Of CreditCardType)

    Public Sub New()

    End Sub

    Public Function RetrieveCreditCardTypes(Optional ActiveOnly As Boolean = False, Optional conn_string As String = "") As List(Of CreditCardType)

      Dim cmd As SqlCommand = Nothing
      Try
        cmd = New SqlCommand("prk.RetrieveCreditCardTypes")
        cmd.Parameters.Add("@ActiveOnly", SqlDbType.Bit).Value = ActiveOnly
        cmd.CommandType = CommandType.StoredProcedure
        Return MyBase.GetListFromCommand(cmd, conn_string)
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveCreditCardTypes"), ex)
        Return Nothing
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
      End Try

    End Function
    Public Function RetrieveCreditCardTypeByBIN(BIN As Integer, Optional conn_string As String = "") As CreditCardType
      Dim cmd As SqlCommand = Nothing
      Try
        cmd = New SqlCommand("prk.RetrieveCreditCardTypeByBIN")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@BIN", SqlDbType.Int).Value = BIN
        If Not String.IsNullOrEmpty(conn_string) Then
          ' A connection is attached only when a string is supplied; otherwise the command goes to
          ' GetListFromCommand with no connection set.
          cmd.Connection = New SqlClient.SqlConnection(conn_string)
        End If
        ' Returns the first item. An empty result makes the index throw, and so does a Nothing
        ' list; the Catch turns either into Nothing.
        Return MyBase.GetListFromCommand(cmd)(0)
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveCreditCardTypebyBIN"), ex)
        Return Nothing
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
      End Try
    End Function

  End Class
End Namespace
