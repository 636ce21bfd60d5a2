Public Class GateVendType

    Public Property GateVendTypeDesc As String
    Public Property GateVendTypeID As Integer

End Class
