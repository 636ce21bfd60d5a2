''' <summary>
''' A recipient record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Recipient

    Public Property DeviceID As Integer
    Public Property EmailAddress As String
    Public Property FullName As String
    Public Property IsSelected As Boolean
    Public Property PhoneNumber As String
    Public Property RecipientId As Long

End Class
