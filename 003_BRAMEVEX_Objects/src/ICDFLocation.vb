''' <summary>
''' A location of a monitored property as the DAL reads it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ICDFLocation

    Public Property LocationID As Integer
    Public Property LocationName As String
    Public Property PropertyID As Integer
    Public Property RecurrenceRetrievalSeconds As Integer

End Class
