''' <summary>
''' A gadget record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class Gadget

    Public Property DataStreamID As Integer
    Public Property Format As String
    Public Property GadgetDataStreamsID As Integer
    Public Property GadgetID As Integer
    Public Property GadgetName As String
    Public Property LocationID As Integer
    Public Property Position As Integer
    Public Property PropertyID As Integer
    Public Property UserID As Integer
    Public Property ViewGadgetID As Integer

End Class
