''' <summary>
''' Declares an empty class with no members, carrying no data.
''' </summary>
Public Class Request
End Class
