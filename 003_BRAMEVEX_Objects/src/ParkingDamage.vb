''' <summary>
''' A parking damage record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class ParkingDamage

    Public Property DamageNotes As String
    Public Property DamageTypeID As Integer
    Public Property Left As Integer
    Public Property Top As Integer

End Class
