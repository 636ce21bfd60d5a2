Public Class ConfigSystemTypeValue
End Class
