''' <summary>
''' An area threshold record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class AreaThreshold

    Public Property AreaID As String
    Public Property ThresholdID As Integer
    Public Property ThresholdKey As String
    Public Property ThresholdValue As Integer

End Class
