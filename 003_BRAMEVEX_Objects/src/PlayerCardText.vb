''' <summary>
''' A player from the players' text file as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class PlayerCardText

    Public Property FirstName As String
    Public Property LastName As String
    Public Property PlayerCard As String
    Public Property Tier As String

End Class
