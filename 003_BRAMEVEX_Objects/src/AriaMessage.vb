''' <summary>
''' A lane display message as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AriaMessage

    Public Property LaneType As String
    Public Property MessageID As Integer
    Public Property MessageText As String

End Class
