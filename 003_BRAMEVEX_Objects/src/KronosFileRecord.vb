Public Class KronosFileRecord
End Class
