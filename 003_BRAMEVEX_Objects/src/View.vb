''' <summary>
''' A view record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class View

    Public Property LocationID As Integer
    Public Property PropertyID As Integer
    Public Property UserID As Integer
    Public Property ViewID As Integer
    Public Property ViewName As String

End Class
