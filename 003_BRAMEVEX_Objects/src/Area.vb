''' <summary>
''' An area record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Area

    Public Property AreaCode As String
    Public Property AreaDesc As String
    Public Property AreaID As Integer
    Public Property IsNestedArea As Boolean
    Public Property NestParentAreaID As Integer
    Public Property SelfHotelOccupied As Integer
    Public Property SelfMonthlyOccupied As Integer
    Public Property SelfOtherOccupied As Integer
    Public Property SelfTransientOccupied As Integer
    Public Property TotalOccupied As Integer
    Public Property TotalSpaces As Integer
    Public Property ValetHotelOccupied As Integer
    Public Property ValetMonthlyOccupied As Integer
    Public Property ValetTransientOccupied As Integer

End Class
