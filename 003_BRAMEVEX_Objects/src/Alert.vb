''' <summary>
''' An alert record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Alert

    Public Property AlertDescription As String
    Public Property AlertID As Integer
    Public Property AlertName As String
    Public Property AlertTypeID As Integer
    Public Property ApplicationID As Integer
    Public Property CurrentValue As Decimal
    Public Property HoursOrDays As String
    Public Property HoursToCheck As Integer
    Public Property IsActive As Boolean
    Public Property IsByEmail As Boolean
    Public Property IsBySMS As Boolean
    Public Property IsOnScreen As Boolean
    Public Property LastSendDatetime As DateTime
    Public Property MinutesToNextAlert As Integer
    Public Property ModuleId As String
    Public Property NextSendDatetime As DateTime
    Public Property [Operator] As String
    Public Property TemplateID As Integer
    Public Property ValueToCompare As String

End Class
