Imports System.Reflection

''' <summary>
''' Connections to the database named by the "ConnectionString" application setting, and the
''' mapping of result rows onto objects.
''' </summary>
Public Class ConnectionHelper

    ''' <summary>The "ConnectionString" application setting, or "" when it is missing.</summary>
    Public Shared ReadOnly Property DefaultConnectionString As String
        Get
            Return ConfigHandler.GetConfigValue(Of String)("ConnectionString", String.Empty)
        End Get
    End Property

    ''' <summary>A new, closed connection; the default one when ConnectionString is empty.</summary>
    Public Shared Function GetConnection(Optional ByVal ConnectionString As String = "") As SqlConnection
        Return New SqlConnection(OrDefault(ConnectionString))
    End Function

    Private Shared Function OrDefault(ByVal ConnectionString As String) As String
        Return If(String.IsNullOrEmpty(ConnectionString), DefaultConnectionString, ConnectionString)
    End Function

    ''' <summary>
    ''' Runs the command and returns every result set. A command without a connection, or whose
    ''' connection has no connection string yet, gets one from ConnectionString, else from the
    ''' default. A connection that was closed is opened for the call and closed after it unless
    ''' LeaveOpen is set; an open one (a caller's, perhaps in a transaction) stays open.
    ''' </summary>
    Public Shared Function GetDataSetFromCommand(ByVal cmd As SqlCommand, Optional ByVal ConnectionString As String = "", Optional ByVal LeaveOpen As Boolean = False) As DataSet
        If cmd.Connection Is Nothing Then cmd.Connection = New SqlConnection()
        If String.IsNullOrEmpty(cmd.Connection.ConnectionString) Then cmd.Connection.ConnectionString = OrDefault(ConnectionString)
        Dim opened As Boolean = False
        If cmd.Connection.State <> ConnectionState.Open Then
            cmd.Connection.Open()
            opened = True
        End If
        Try
            Dim ds As New DataSet()
            Using da As New SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
            Return ds
        Finally
            If opened AndAlso Not LeaveOpen Then cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>Maps the first table of the data set, see ConvertToList.</summary>
    Public Shared Function DataSetToList(Of T As New)(ByVal ds As DataSet) As List(Of T)
        Return ConvertToList(Of T)(ds.Tables(0))
    End Function

    ''' <summary>
    ''' One new T a row. Each column fills the writable property of the same name, compared
    ''' without case; a DBNull cell leaves the property at its default, and other values are
    ''' converted to the property's type. Columns without a property are skipped.
    ''' </summary>
    Public Shared Function ConvertToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Dim list As New List(Of T)
        If dt Is Nothing Then Return list
        Dim props As New List(Of KeyValuePair(Of DataColumn, PropertyInfo))
        For Each col As DataColumn In dt.Columns
            Dim prop As PropertyInfo = GetType(T).GetProperty(col.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If prop IsNot Nothing AndAlso prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 Then
                props.Add(New KeyValuePair(Of DataColumn, PropertyInfo)(col, prop))
            End If
        Next
        For Each row As DataRow In dt.Rows
            Dim item As New T()
            For Each p In props
                Dim value As Object = row(p.Key)
                If Not IsDBNull(value) Then p.Value.SetValue(item, ConvertValue(value, p.Value.PropertyType), Nothing)
            Next
            list.Add(item)
        Next
        Return list
    End Function

    Private Shared Function ConvertValue(ByVal value As Object, ByVal target As Type) As Object
        Dim baseType As Type = If(Nullable.GetUnderlyingType(target), target)
        If baseType.IsInstanceOfType(value) Then Return value
        If baseType.IsEnum Then Return [Enum].ToObject(baseType, Convert.ChangeType(value, [Enum].GetUnderlyingType(baseType)))
        If baseType Is GetType(Object) Then Return value
        If baseType Is GetType(Boolean) AndAlso TypeOf value Is String Then
            Dim s As String = CStr(value).Trim()
            Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
        End If
        If baseType Is GetType(Guid) Then Return New Guid(value.ToString())
        If baseType Is GetType(TimeSpan) AndAlso TypeOf value Is DateTime Then Return CDate(value).TimeOfDay
        Return Convert.ChangeType(value, baseType, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
