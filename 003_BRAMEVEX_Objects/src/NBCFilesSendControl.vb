''' <summary>
''' A nbcfiles send control record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class NBCFilesSendControl

    Public Property EndDatetime As String
    Public Property ErrorMessage As String
    Public Property FileID As Long
    Public Property FileNameDetail As String
    Public Property FileNameSummary As String
    Public Property Notes As String
    Public Property Resend As Boolean
    Public Property StartDatetime As String
    Public Property Status As String

End Class
