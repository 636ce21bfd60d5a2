''' <summary>
''' A data stream reading as the snapshot query returns it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Snapshot

    Public Property DataStreamID As Integer
    Public Property LocationID As Integer
    Public Property RetrievedDateTime As DateTime
    Public Property Value As Decimal

End Class
