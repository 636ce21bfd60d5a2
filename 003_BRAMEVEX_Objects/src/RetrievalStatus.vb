''' <summary>
''' Pairs an AverageMinutes decimal with a NumberOfRecords count; no logic.
''' </summary>
Public Class RetrievalStatus

    Public Property AverageMinutes As Decimal
    Public Property NumberOfRecords As Integer

End Class
