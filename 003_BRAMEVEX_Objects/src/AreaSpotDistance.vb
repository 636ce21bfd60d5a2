Public Class AreaSpotDistance
End Class
