Imports System.Data.SqlTypes

''' <summary>
''' Turns .NET values into parameter values: an unset value (empty text, an ID of 0 or less, a
''' date outside the SQL Server datetime range) becomes DBNull. Also reads reader values with a
''' default for DBNull.
''' </summary>
Public Class DBHelper

    Public Shared Function CheckSqlString(ByVal Value As String) As Object
        If String.IsNullOrEmpty(Value) Then Return DBNull.Value
        Return Value
    End Function

    Public Shared Function CheckSqlInt(ByVal Value As Object) As Object
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) OrElse CLng(Value) <= 0 Then Return DBNull.Value
        Return CInt(Value)
    End Function

    Public Shared Function CheckSqlBigInt(ByVal Value As Object) As Object
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) OrElse CLng(Value) <= 0 Then Return DBNull.Value
        Return CLng(Value)
    End Function

    Public Shared Function CheckSqlDateTime(ByVal Value As DateTime) As Object
        If Not IsValidSqlDateTime(Value) Then Return DBNull.Value
        Return Value
    End Function

    ''' <summary>True when the date lies inside the SQL Server datetime range (1753 to 9999).</summary>
    Public Shared Function IsValidSqlDateTime(ByVal Value As DateTime) As Boolean
        Return Value >= SqlDateTime.MinValue.Value AndAlso Value <= SqlDateTime.MaxValue.Value
    End Function

    ''' <summary>True when the date is unset (DateTime.MinValue).</summary>
    Public Shared Function IsEmptyDotNetDateTime(ByVal Value As DateTime) As Boolean
        Return Value = DateTime.MinValue
    End Function

    Public Shared Shadows Function ToString(ByVal Value As Object, ByVal DefaultValue As String) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return Value.ToString()
    End Function

    Public Shared Function ToInt32(ByVal Value As Object, ByVal DefaultValue As Integer) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return Convert.ToInt32(Value)
    End Function

    Public Shared Function ToBool(ByVal Value As Object, ByVal DefaultValue As Boolean) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return Convert.ToBoolean(Value)
    End Function

End Class
