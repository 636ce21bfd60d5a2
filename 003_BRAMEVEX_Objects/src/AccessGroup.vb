''' <summary>
''' An access group record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AccessGroup

    Public Property AccessGroupDesc As String
    Public Property AccessGroupID As Integer
    Public Property Devices As List(Of Device)

End Class
