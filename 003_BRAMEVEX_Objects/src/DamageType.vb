''' <summary>
''' A damage type as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class DamageType

    Public Property DamageTypeDesc As String
    Public Property DamageTypeID As Integer

End Class
