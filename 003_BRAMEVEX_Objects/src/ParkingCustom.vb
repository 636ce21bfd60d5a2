''' <summary>
''' A parking custom record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParkingCustom

    Public Property CashCardNumber As String
    Public Property CheckNumber As String
    Public Property CustomBinaryField0 As Byte()
    Public Property CustomField0 As String
    Public Property CustomField1 As String
    Public Property CustomField10 As String
    Public Property CustomField2 As String
    Public Property CustomField3 As String
    Public Property CustomField4 As String
    Public Property CustomField5 As String
    Public Property CustomField6 As String
    Public Property CustomField7 As String
    Public Property CustomField8 As String
    Public Property CustomField9 As String
    Public Property ParkingTransID As Integer
    Public Property PatronID As String
    Public Property PickupAssignmentDateTime As DateTime
    Public Property PickupCreateDateTime As DateTime
    Public Property PickupDateTime As DateTime

End Class
