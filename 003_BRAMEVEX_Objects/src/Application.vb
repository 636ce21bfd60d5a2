''' <summary>
''' An application record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Application

    Public Property ApplicationID As Integer
    Public Property ApplicationName As String

End Class
