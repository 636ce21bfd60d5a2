''' <summary>
''' The same average-and-count pair as RetrievalStatus, keyed by a LocationID.
''' </summary>
Public Class RetrievalStatusLocation

    Public Property AverageMinutes As Decimal
    Public Property LocationID As Integer
    Public Property NumberOfRecords As Integer

End Class
