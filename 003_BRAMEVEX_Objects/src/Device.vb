''' <summary>
''' A device record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Device

    Public Property ActivationCode As String
    Public Property BeaconDistance As String
    Public Property DeviceID As Integer
    Public Property DeviceModel As String
    Public Property DeviceName As String
    Public Property DeviceTypeID As Integer
    Public Property EntryExit As String
    Public Property iOSVersion As String
    Public Property IsActive As Boolean
    Public Property MAC As String
    Public Property Major As String
    Public Property Minor As String
    Public Property MobileGateVend As Boolean
    Public Property Notes As String
    Public Property ProximityID As String

End Class
