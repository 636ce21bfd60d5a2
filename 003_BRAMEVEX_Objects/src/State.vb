''' <summary>
''' A state record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class State

    Public Property OrderBy As String
    Public Property StateAbbrev As String
    Public Property StateDesc As String
    Public Property StateID As Integer

End Class
