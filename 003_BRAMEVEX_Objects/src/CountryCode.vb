''' <summary>
''' A country code record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CountryCode

    Public Property CountryName As String
    Public Property DialCode As String
    Public Property ISO As String

End Class
