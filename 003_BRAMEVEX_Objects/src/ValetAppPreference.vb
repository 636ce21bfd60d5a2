Public Class ValetAppPreference
End Class
