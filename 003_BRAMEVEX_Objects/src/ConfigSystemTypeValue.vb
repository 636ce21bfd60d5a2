''' <summary>
''' A config system type value record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ConfigSystemTypeValue

    Public Property ConfigSystemTypeID As Integer
    Public Property ConfigSystemTypeValueID As Integer
    Public Property TypeValue As String
    Public Property TypeValueDesc As String

End Class
