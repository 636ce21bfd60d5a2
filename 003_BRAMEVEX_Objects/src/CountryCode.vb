Public Class CountryCode
End Class
