''' <summary>
''' A case record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class [Case]

    Public Property Acknowledgements As List(Of CaseAcknowledgement)
    Public Property AlertID As Integer
    Public Property CaseID As Integer
    Public Property Notes As List(Of CaseNote)

End Class
