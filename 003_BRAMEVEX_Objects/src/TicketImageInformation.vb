''' <summary>
''' A ticket image information record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class TicketImageInformation

    ''' <summary>
    ''' ArrivalDateTime and RetrievalDateTime are value types, so an unfilled one reads as
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property ArrivalDateTime As DateTime
    ''' <summary>
    ''' Each camera position comes as a pair of an ImageURL and a Letter string. The same nine
    ''' positions appear once for entry and once for exit, so code that walks them must keep both
    ''' halves and both sides in step.
    ''' </summary>
    Public Property EntryDriverFrontImageURL As String
    Public Property EntryDriverFrontLetter As String
    Public Property EntryDriverRearImageURL As String
    Public Property EntryDriverRearLetter As String
    Public Property EntryDriverSideImageURL As String
    Public Property EntryDriverSideLetter As String
    Public Property EntryHoodImageURL As String
    Public Property EntryHoodLetter As String
    Public Property EntryLicensePlateImageURL As String
    Public Property EntryLicensePlateLetter As String
    Public Property EntryPassengerFrontImageURL As String
    Public Property EntryPassengerFrontLetter As String
    Public Property EntryPassengerRearImageURL As String
    Public Property EntryPassengerRearLetter As String
    Public Property EntryPassengerSideImageURL As String
    Public Property EntryPassengerSideLetter As String
    Public Property EntryRoofImageURL As String
    Public Property EntryRoofLetter As String
    Public Property ExitDriverFrontImageURL As String
    Public Property ExitDriverFrontLetter As String
    Public Property ExitDriverRearImageURL As String
    Public Property ExitDriverRearLetter As String
    Public Property ExitDriverSideImageURL As String
    Public Property ExitDriverSideLetter As String
    Public Property ExitHoodImageURL As String
    Public Property ExitHoodLetter As String
    Public Property ExitLicensePlateImageURL As String
    Public Property ExitLicensePlateLetter As String
    Public Property ExitPassengerFrontImageURL As String
    Public Property ExitPassengerFrontLetter As String
    Public Property ExitPassengerRearImageURL As String
    Public Property ExitPassengerRearLetter As String
    Public Property ExitPassengerSideImageURL As String
    Public Property ExitPassengerSideLetter As String
    Public Property ExitRoofImageURL As String
    Public Property ExitRoofLetter As String
    ''' <summary>
    ''' ImageFolder and ImageType are separate strings next to the per-position URLs; nothing in
    ''' this class combines them into a path.
    ''' </summary>
    Public Property ImageFolder As String
    Public Property ImageType As String
    ''' <summary>
    ''' ParkingTransID is Integer here but Long in TicketInformation and VehicleImage, so an ID
    ''' above Int32.MaxValue taken from those classes will not fit here.
    ''' </summary>
    Public Property ParkingTransID As Integer
    Public Property RetrievalDateTime As DateTime
    Public Property TicketNumber As String

End Class
