''' <summary>
''' A custom provider item record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CustomProviderItem

    Public Property CustomName As String
    Public Property CustomProviderID As Integer
    Public Property IsDefault As Boolean

End Class
