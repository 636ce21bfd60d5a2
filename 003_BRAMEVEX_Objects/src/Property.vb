''' <summary>
''' A property record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class [Property]

    Public Property ConnectionGenericString As String
    Public Property ConnectionTypeID As Integer
    Public Property DataStreamsToBeUpdated As List(Of DataStream)
    Public Property PropertyDesc As String
    Public Property PropertyID As Integer
    Public Property PropertyName As String

End Class
