Public Class GateVendType
End Class
