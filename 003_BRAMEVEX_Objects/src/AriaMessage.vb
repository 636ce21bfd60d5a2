Public Class AriaMessage
End Class
