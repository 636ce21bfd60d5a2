''' <summary>
''' Holds a session's key, authorization token, MAC, user, application and creation time; no logic.
''' </summary>
Public Class SessionKey
    Public Property ApplicationID As Integer
    Public Property AuthorizationToken As String
    Public Property CreationDateTime As DateTime
    Public Property MAC As String
    Public Property SessionKey As String
    Public Property UserID As Integer
End Class
