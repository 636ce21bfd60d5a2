''' <summary>
''' A type claim record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TypeClaim

    Public Property TypeClaimDesc As String
    Public Property TypeClaimID As Integer

End Class
