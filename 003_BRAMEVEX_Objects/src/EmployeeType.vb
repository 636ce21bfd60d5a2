''' <summary>
''' An employee type record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class EmployeeType

    Public Property Cashier As Boolean
    Public Property EmployeeTypeDesc As String
    Public Property EmployeeTypeID As Integer
    Public Property IsOpenGate As Boolean
    Public Property IsPassbackControlled As Boolean
    Public Property IsRequiredTakePicture As Boolean
    Public Property IsRequiredTicket As Boolean

End Class
