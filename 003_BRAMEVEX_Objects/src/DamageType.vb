Public Class DamageType
End Class
