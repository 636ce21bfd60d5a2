''' <summary>
''' A cash type record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CashType

    Public Property CashTypeDesc As String
    Public Property CashTypeID As Integer

End Class
