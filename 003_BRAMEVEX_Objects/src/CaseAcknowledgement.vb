''' <summary>
''' A case acknowledgement record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class CaseAcknowledgement

    Public Property AcknowledgementID As Long
    Public Property AcknowledgementType As String
    Public Property CaseID As Long
    Public Property UserID As Long

End Class
