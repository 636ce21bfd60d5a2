Public Class AlaskaMileageRecord
End Class
