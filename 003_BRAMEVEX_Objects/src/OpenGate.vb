''' <summary>
''' An open gate record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class OpenGate

    Public Property COMPort As Integer
    Public Property DeviceID As Integer
    Public Property EmployeeID As Integer
    Public Property IsGateOpen As Boolean
    Public Property OpenGateDateTime As DateTime
    Public Property OpenGateID As Integer

End Class
