''' <summary>
''' Base of the DAL classes: runs a command through ConnectionHelper and maps its first result
''' set onto T (or another type given to the generic forms). Each helper takes an optional
''' connection string that is used only when the command has no connection of its own.
''' </summary>
Public Class GenericDALv2(Of T As New)

    Protected _log As LogHandler = New LogHandler("BRAMEVEX")
    Protected _PropertyID As Integer

    Public Function GetDataSetFromCommand(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As DataSet
        Return ConnectionHelper.GetDataSetFromCommand(cmd, ConnectionString)
    End Function

    ''' <summary>As GetDataSetFromCommand, but a connection opened for the call is left open.</summary>
    Public Function GetDataSetFromCommandButDontCloseConnection(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As DataSet
        Return ConnectionHelper.GetDataSetFromCommand(cmd, ConnectionString, True)
    End Function

    Public Function GetListFromCommand(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As List(Of T)
        Return GetListFromCommand(Of T)(cmd, ConnectionString)
    End Function

    Public Function GetListFromCommand(Of X As New)(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As List(Of X)
        Dim ds As DataSet = GetDataSetFromCommand(cmd, ConnectionString)
        If ds.Tables.Count = 0 Then Return New List(Of X)
        Return ConnectionHelper.ConvertToList(Of X)(ds.Tables(0))
    End Function

    ''' <summary>The first mapped row, or Nothing when there is none.</summary>
    Public Function GetItemFromCommand(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As T
        Return GetItemFromCommand(Of T)(cmd, ConnectionString)
    End Function

    Public Function GetItemFromCommand(Of X As New)(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As X
        Dim list As List(Of X) = GetListFromCommand(Of X)(cmd, ConnectionString)
        If list.Count = 0 Then Return Nothing
        Return list(0)
    End Function

    ''' <summary>The first column of the first row as text; "" when there is no row or it is NULL.</summary>
    Public Function GetValueFromCommand(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "") As String
        Dim ds As DataSet = GetDataSetFromCommand(cmd, ConnectionString)
        If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return String.Empty
        Return Convert.ToString(ds.Tables(0).Rows(0)(0))
    End Function

End Class
