''' <summary>
''' A config system item record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ConfigSystemItem

    Public Property ConfigID As Integer
    Public Property ConfigKey As String
    Public Property ConfigSystemtypeID As Integer
    Public Property ConfigValue As String
    Public Property DeviceID As Integer

End Class
