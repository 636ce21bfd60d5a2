''' <summary>
''' A properties record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Properties

    Public Property PropertyID As Integer
    Public Property PropertyName As String
    Public Property URL As String

End Class
