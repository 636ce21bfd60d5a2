Public Class ParkingGarageEntryExit
End Class
