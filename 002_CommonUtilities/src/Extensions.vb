Imports System.Runtime.CompilerServices

''' <summary>
''' Conversions of loosely typed values (parameter and cell values held as Object).
''' </summary>
Public Module Extensions

    ''' <summary>
    ''' The value as a Boolean: a Boolean as it is, a number as non-zero, text as "true"/"false" or
    ''' a number; DefaultValue for Nothing, DBNull or anything else.
    ''' </summary>
    <Extension()>
    Public Function ToBooleanOrDefault(ByVal Value As Object, ByVal DefaultValue As Boolean) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        If TypeOf Value Is Boolean Then Return CBool(Value)
        Dim text As String = Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture).Trim()
        Dim flag As Boolean
        If Boolean.TryParse(text, flag) Then Return flag
        Dim number As Decimal
        If Decimal.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, number) Then Return number <> 0
        Return DefaultValue
    End Function

End Module
