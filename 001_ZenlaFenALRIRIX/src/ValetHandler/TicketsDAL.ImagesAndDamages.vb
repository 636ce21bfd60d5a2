' Builds the storage locations of a valet ticket's vehicle images and reads and writes that
' ticket's damage records, as part of the tickets data-access class. Images are found in two ways.
' One way builds file names from configured view letters plus the ticket number and arrival time.
' The other reads image rows from the [val].[RetrieveImagesForValetApp] stored procedure and
' places them by position into the eighteen entry and exit view slots of TicketImageInformation.
' The damage methods and image lookups run stored procedures through GetDataSetFromCommand. Each
' of them disposes its command and DataSet in a Finally block.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
Partial Public Class TicketsDAL
    Inherits GenericDALv2(Of TicketInformation)

#Region "TICKET IMAGES"

    ''' <summary>
    ''' Works out a path for each of the eighteen entry and exit images of a ticket. It does not
    ''' query the database or check that the files exist. The folder is the VehicleImagePath setting
    ''' plus a yyyyMMdd folder for the arrival day. Each file name is the ticket number, an
    ''' underscore, the HHmm arrival time, the view's configured letter, a dot and the configured
    ''' image type. Example: VehicleImagePath D:\Img, ticket 123, arrival at 14:05, entry plate
    ''' letter A and type jpg give D:\Img\&lt;yyyyMMdd&gt;\123_1405A.jpg before RemoveDoubleWhack is
    ''' applied.
    ''' </summary>
    Public Function RetrieveTicketImages(ByVal TicketNumber As String, ByVal ArrivalDateTime As Date) As TicketImageInformation
        Dim TicketImages As New TicketImageInformation
        Try
            Dim VehicleImagesPath As String = ConfigHandler.GetConfigValue(Of String)("VehicleImagePath", "")
            ' Only the keys matched below are used, and other keys are ignored. A view whose key
            ' never appears keeps whatever value TicketImageInformation starts with for its
            ' letter. If a key appears twice, the later entry wins.
            Dim ImageConfigs As List(Of ConfigSystemItem) = GetImageConfig()

            For i As Integer = 0 To ImageConfigs.Count - 1
                ' Keys must match these literals exactly. The two license plate keys use the
                ' "images_" prefix while every other key uses "image_", so a configuration row
                ' must follow that spelling.
                Select Case ImageConfigs.Item(i).ConfigKey
                    Case "image_imageType"
                        TicketImages.ImageType = ImageConfigs.Item(i).ConfigValue
                    Case "images_entryLprLetter"
                        TicketImages.EntryLicensePlateLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryDriverSideLetter"
                        TicketImages.EntryDriverSideLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryDriverFrontLetter"
                        TicketImages.EntryDriverFrontLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryPassengerFrontLetter"
                        TicketImages.EntryPassengerFrontLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryPassengerSideLetter"
                        TicketImages.EntryPassengerSideLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryPassengerRearLetter"
                        TicketImages.EntryPassengerRearLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryDriverRearLetter"
                        TicketImages.EntryDriverRearLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryHoodLetter"
                        TicketImages.EntryHoodLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_entryRoofLetter"
                        TicketImages.EntryRoofLetter = ImageConfigs.Item(i).ConfigValue
                    Case "images_exitLprLetter"
                        TicketImages.ExitLicensePlateLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitDriverSideLetter"
                        TicketImages.ExitDriverSideLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitDriverFrontLetter"
                        TicketImages.ExitDriverFrontLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitPassengerFrontLetter"
                        TicketImages.ExitPassengerFrontLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitPassengerSideLetter"
                        TicketImages.ExitPassengerSideLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitPassengerRearLetter"
                        TicketImages.ExitPassengerRearLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitDriverRearLetter"
                        TicketImages.ExitDriverRearLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitHoodLetter"
                        TicketImages.ExitHoodLetter = ImageConfigs.Item(i).ConfigValue
                    Case "image_exitRoofLetter"
                        TicketImages.ExitRoofLetter = ImageConfigs.Item(i).ConfigValue
                End Select
            Next

            ' HHmm is the 24-hour clock, so a 2:05 PM arrival gives 1405. The same arrival time is
            ' used for every view, entry and exit alike.
            Dim arrDateFormated As String = ArrivalDateTime.ToString("yyyyMMdd")
            Dim arrTimeFormated As String = ArrivalDateTime.ToString("HHmm")

            TicketImages.TicketNumber = TicketNumber
            TicketImages.ArrivalDateTime = ArrivalDateTime
            ' RetrievalDateTime gets the default Date value rather than the current time or a
            ' stored retrieval time.
            TicketImages.RetrievalDateTime = New Date
            ' Every image of the ticket sits in the single folder for its arrival day, whatever
            ' day the exit images were taken.
            TicketImages.ImageFolder = UtilsHandler.RemoveDoubleWhack(VehicleImagesPath & "\" & arrDateFormated)

            Dim ImageFileName As String
            'Get images urls
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryLicensePlateLetter & "." & TicketImages.ImageType
            ' All eighteen paths follow one pattern and differ only in the view letter. Two views
            ' configured with the same letter therefore get the same file name.
            TicketImages.EntryLicensePlateImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryDriverSideLetter & "." & TicketImages.ImageType
            TicketImages.EntryDriverSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryDriverFrontLetter & "." & TicketImages.ImageType
            TicketImages.EntryDriverFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryPassengerFrontLetter & "." & TicketImages.ImageType
            TicketImages.EntryPassengerFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryPassengerSideLetter & "." & TicketImages.ImageType
            TicketImages.EntryPassengerSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryPassengerRearLetter & "." & TicketImages.ImageType
            TicketImages.EntryPassengerRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryDriverRearLetter & "." & TicketImages.ImageType
            TicketImages.EntryDriverRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryHoodLetter & "." & TicketImages.ImageType
            TicketImages.EntryHoodImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.EntryRoofLetter & "." & TicketImages.ImageType
            TicketImages.EntryRoofImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ' The exit views reuse the arrival HHmm. Entry and exit files of one ticket are told
            ' apart only by their letters.
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitLicensePlateLetter & "." & TicketImages.ImageType
            TicketImages.ExitLicensePlateImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitDriverSideLetter & "." & TicketImages.ImageType
            TicketImages.ExitDriverSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitDriverFrontLetter & "." & TicketImages.ImageType
            TicketImages.ExitDriverFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitPassengerFrontLetter & "." & TicketImages.ImageType
            TicketImages.ExitPassengerFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitPassengerSideLetter & "." & TicketImages.ImageType
            TicketImages.ExitPassengerSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitPassengerRearLetter & "." & TicketImages.ImageType
            TicketImages.ExitPassengerRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitDriverRearLetter & "." & TicketImages.ImageType
            TicketImages.ExitDriverRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitHoodLetter & "." & TicketImages.ImageType
            TicketImages.ExitHoodImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
            ImageFileName = TicketImages.ImageFolder & "\" & TicketNumber & "_" & arrTimeFormated & TicketImages.ExitRoofLetter & "." & TicketImages.ImageType
            TicketImages.ExitRoofImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketImages"), ex)
            TicketImages = Nothing
            ' The exception is logged and then rethrown with its original stack trace. Callers see
            ' the failure instead of a Nothing result.
            Throw
        End Try

        Return TicketImages
    End Function

    ''' <summary>
    ''' Builds the image slots for a parking transaction from the rows its stored procedure returns,
    ''' taken in row order. Row 0 fills the entry plate slot, rows 1 to 8 fill the other entry
    ''' views, and rows 9 to 17 fill the exit views in the same view order as RetrieveTicketImages.
    ''' Rows after 17 are ignored, and slots with no row stay unset. If ImagesFolder contains
    ''' "http", web URLs are built and also appended to ValetAppImagePaths; otherwise file paths are
    ''' built under a per-day folder. The method returns Nothing when no rows or no ticket are
    ''' found, and on any exception, which is logged and not rethrown.
    ''' </summary>
    Public Function RetrieveTicketValetAppImagesByTransID(ByVal TransID As Long, ByVal ImagesFolder As String, Optional ByRef ValetAppImagePaths As List(Of String) = Nothing) As TicketImageInformation
        Dim TicketImages As New TicketImageInformation
        Dim cmd As SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim ticketInfo As TicketInformation = Nothing
        Dim ImageList As List(Of VehicleImage) = Nothing
        Try
            ' The stored procedure runs only for a positive transaction ID.
            If TransID > 0 Then
                cmd = New SqlCommand("[val].[RetrieveImagesForValetApp]")
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.Clear()
                ' BigInt matches the Long TransID, so the full 64-bit range reaches the procedure.
                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = TransID
                ds = GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' ConvertToList maps the table's columns onto VehicleImage objects.
                            ' Only ImageName is read from them below.
                            ImageList = CommonUtilities.ConnectionHelper.ConvertToList(Of VehicleImage)(ds.Tables(0))
                        End If
                    End If
                End If
                ' ImageList is still Nothing if the DataSet is missing, has no tables or has no
                ' rows. In each case the method logs and returns early. The Finally block still
                ' runs after this Return, but finds cmd and ds already set to Nothing.
                If ImageList Is Nothing Then
                    TicketImages = Nothing
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    cmd = Nothing
                    If Not ds Is Nothing Then
                        ds.Dispose()
                        ds = Nothing
                    End If
                    ticketInfo = Nothing
                    _log.Error(String.Format("Unable to retrieve ticket information for ParkingTransID {0}. Method {1}, ValetHandler.", TransID, "RetrieveTicketImages"))
                    Return Nothing
                End If
                ' A converted list with no items is treated the same as no list: it is logged and
                ' Nothing is returned.
                If ImageList.Count = 0 Then
                    TicketImages = Nothing
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    cmd = Nothing
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    cmd = Nothing
                    If Not ds Is Nothing Then
                        ds.Dispose()
                        ds = Nothing
                    End If
                    ticketInfo = Nothing
                    _log.Error(String.Format("Unable to retrieve ticket information for ParkingTransID {0}. Method {1}, ValetHandler.", TransID, "RetrieveTicketImages"))
                    Return Nothing
                End If
                ' The ticket supplies the ticket number and the arrival and retrieval times. Its
                ' arrival time chooses the day folder, so the images must be stored under the
                ' ticket's arrival day.
                ticketInfo = RetrieveTicketByParkingTransID(TransID, "")
                If ticketInfo Is Nothing Then
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    cmd = Nothing
                    If Not ds Is Nothing Then
                        ds.Dispose()
                        ds = Nothing
                    End If
                    ticketInfo = Nothing
                    ' A missing ticket returns Nothing without a log entry, unlike the two
                    ' empty-image cases above.
                    Return Nothing
                End If
            End If
            Dim TicketNumber As String = ticketInfo.TicketNumber
            ' The yyyyMMdd day string names the subfolder in both the file and the URL forms.
            Dim imageDay As String = ticketInfo.ArrivalDateTime.ToString("yyyyMMdd")
            Dim arrTimeFormated As String = ticketInfo.ArrivalDateTime.ToString("HHmm")

            TicketImages.TicketNumber = ticketInfo.TicketNumber
            TicketImages.ArrivalDateTime = ticketInfo.ArrivalDateTime
            ' This method takes the retrieval time from the ticket record, while
            ' RetrieveTicketImages uses the default Date.
            TicketImages.RetrievalDateTime = ticketInfo.RetrievalDateTime
            TicketImages.ParkingTransID = TransID

            ' String.Contains is an ordinal, case-sensitive check, so only a lowercase "http"
            ' anywhere in ImagesFolder selects the URL form.
            If Not ImagesFolder.Contains("http") Then
                ' ImageFolder is set only in the file-path form. In the URL form it stays unset
                ' and the slots take their values from ValetAppImagePaths.
                TicketImages.ImageFolder = ImagesFolder & "\" & imageDay
            Else
                ' In the URL form the caller must pass an empty list. The slot code below reads
                ' ValetAppImagePaths by index and expects URL n at position n. If the list is
                ' Nothing, those reads throw, and the catch block turns that into a Nothing
                ' result.
                If Not ValetAppImagePaths Is Nothing Then
                    If Not ImageList Is Nothing Then
                        If ImageList.Count > 0 Then
                            For Each ImgRow In ImageList
                                If Not ImagesFolder.Substring(ImagesFolder.Length - 1, 1).Equals("/") Then
                                    ValetAppImagePaths.Add(String.Format("{0}/{1}/{2}", ImagesFolder, imageDay, ImgRow.ImageName))
                                Else
                                    ValetAppImagePaths.Add(String.Format("{0}{1}/{2}", ImagesFolder, imageDay, ImgRow.ImageName))
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            Dim ImageFileName As String
            'Get images urls
            If ImageList.Count > 0 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(0).ImageName
                    TicketImages.EntryLicensePlateImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    ' The URL form takes the already-built URL at the same position as the row,
                    ' which relies on ValetAppImagePaths having been filled from ImageList in
                    ' order.
                    TicketImages.EntryLicensePlateImageURL = ValetAppImagePaths.Item(0)
                End If
            End If
            If ImageList.Count > 1 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(1).ImageName
                    TicketImages.EntryDriverSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryDriverSideImageURL = ValetAppImagePaths.Item(1)
                End If
            End If
            If ImageList.Count > 2 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(2).ImageName
                    TicketImages.EntryDriverFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryDriverFrontImageURL = ValetAppImagePaths.Item(2)
                End If
            End If
            If ImageList.Count > 3 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(3).ImageName
                    TicketImages.EntryPassengerFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryPassengerFrontImageURL = ValetAppImagePaths.Item(3)
                End If
            End If
            If ImageList.Count > 4 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(4).ImageName
                    TicketImages.EntryPassengerSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryPassengerSideImageURL = ValetAppImagePaths.Item(4)
                End If
            End If
            If ImageList.Count > 5 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(5).ImageName
                    TicketImages.EntryPassengerRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryPassengerRearImageURL = ValetAppImagePaths.Item(5)
                End If
            End If
            If ImageList.Count > 6 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(6).ImageName
                    TicketImages.EntryDriverRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryDriverRearImageURL = ValetAppImagePaths.Item(6)
                End If
            End If
            If ImageList.Count > 7 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(7).ImageName
                    TicketImages.EntryHoodImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryHoodImageURL = ValetAppImagePaths.Item(7)
                End If
            End If
            If ImageList.Count > 8 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(8).ImageName
                    TicketImages.EntryRoofImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.EntryRoofImageURL = ValetAppImagePaths.Item(8)
                End If
            End If
            ' Exit slots start at row 9, so the procedure's row order decides which picture lands
            ' in which slot. The code does not look at the image name to choose a slot.
            If ImageList.Count > 9 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(9).ImageName
                    TicketImages.ExitLicensePlateImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitLicensePlateImageURL = ValetAppImagePaths.Item(9)
                End If
            End If
            If ImageList.Count > 10 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(10).ImageName
                    TicketImages.ExitDriverSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitDriverSideImageURL = ValetAppImagePaths.Item(10)
                End If
            End If
            If ImageList.Count > 11 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(11).ImageName
                    TicketImages.ExitDriverFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitDriverFrontImageURL = ValetAppImagePaths.Item(11)
                End If
            End If
            If ImageList.Count > 12 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(12).ImageName
                    TicketImages.ExitPassengerFrontImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitPassengerFrontImageURL = ValetAppImagePaths.Item(12)
                End If
            End If
            If ImageList.Count > 13 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(13).ImageName
                    TicketImages.ExitPassengerSideImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitPassengerSideImageURL = ValetAppImagePaths.Item(13)
                End If
            End If
            If ImageList.Count > 14 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(14).ImageName
                    TicketImages.ExitPassengerRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitPassengerRearImageURL = ValetAppImagePaths.Item(14)
                End If
            End If
            If ImageList.Count > 15 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(15).ImageName
                    TicketImages.ExitDriverRearImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitDriverRearImageURL = ValetAppImagePaths.Item(15)
                End If
            End If
            If ImageList.Count > 16 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(16).ImageName
                    TicketImages.ExitHoodImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitHoodImageURL = ValetAppImagePaths.Item(16)
                End If
            End If
            ' Row 17 fills the last slot. Any rows after it are ignored, although in the URL form
            ' their URLs are still in ValetAppImagePaths.
            If ImageList.Count > 17 Then
                If Not ImagesFolder.Contains("http") Then
                    ImageFileName = TicketImages.ImageFolder & "\" & ImageList.Item(17).ImageName
                    TicketImages.ExitRoofImageURL = UtilsHandler.RemoveDoubleWhack(ImageFileName)
                Else
                    TicketImages.ExitRoofImageURL = ValetAppImagePaths.Item(17)
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketImages"), ex)
            ' Errors are swallowed here, unlike RetrieveTicketImages. Callers cannot tell a
            ' failure from a transaction that has no images.
            TicketImages = Nothing
        Finally
            ' This runs after every path, including the early Returns. Those paths already set cmd
            ' and ds to Nothing, so nothing is disposed twice.
            If Not ds Is Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

        Return TicketImages
    End Function


    ''' <summary>
    ''' Returns the ImagePath column of each row from the same stored procedure, in row order, with
    ''' no ticket lookup and no slot mapping. The result is Nothing, not an empty list, when TransID
    ''' is not positive, when no rows come back, or when an error occurs. Errors are logged and
    ''' swallowed.
    ''' </summary>
    Public Function RetrieveTicketValetAppImagesByTransID(ByVal TransID As Long) As List(Of String)
        Dim cmd As SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim ValetAppImagePaths As List(Of String) = Nothing
        Try
            If TransID > 0 Then
                cmd = New SqlCommand("[val].[RetrieveImagesForValetApp]")
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = TransID
                ds = GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ValetAppImagePaths = New List(Of String)
                            For Each ImgRow As DataRow In ds.Tables(0).Rows
                                ' CStr throws on a DBNull ImagePath, and the catch block then
                                ' discards every path collected so far, so the whole result
                                ' becomes Nothing.
                                ValetAppImagePaths.Add(CStr(ImgRow("ImagePath")))
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketImages"), ex)
            ValetAppImagePaths = Nothing
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return ValetAppImagePaths
    End Function

#End Region

#Region "DAMAGE"

    ''' <summary>
    ''' Loads the damage records of a ticket, optionally narrowed to one ticket sequence, as
    ''' ParkingDamage objects. It returns Nothing, not an empty list, when the procedure returns no
    ''' rows or when an error occurs. Errors are logged and swallowed.
    ''' </summary>
    Public Function RetrieveTicketDamages(ByVal TicketNumber As String, Optional ByVal TicketSequence As Integer = 0) As List(Of ParkingDamage)
        Dim Damages As List(Of ParkingDamage) = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("[val].[RetrieveParkingDamages]")
            cmd.CommandType = Data.CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
            ' A sequence of 0 or less leaves the @TicketSequence parameter out of the call.
            If TicketSequence > 0 Then
                cmd.Parameters.Add("@TicketSequence", SqlDbType.NVarChar).Value = TicketSequence
            End If
            ' PropertyID is read from configuration on every call and stored in the class field
            ' _PropertyID, which the add/delete method overwrites the same way. A non-numeric
            ' value makes CInt throw, and this method then returns Nothing.
            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
            ' @PropertyID is sent only when the configured value is above 1. Otherwise the
            ' procedure runs without that parameter.
            If _PropertyID > 1 Then
                With cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int))
                    .Value = _PropertyID
                End With
            End If
            ds = GetDataSetFromCommand(cmd)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' ConvertToList maps each row onto a ParkingDamage. It runs only when at
                        ' least one row came back, which is why an empty result is Nothing.
                        Damages = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingDamage)(ds.Tables(0))
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketDamages"), ex)
            Damages = Nothing
        Finally
            ' Disposal happens in Finally, so it also runs after the catch block has set the
            ' result to Nothing.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing

            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return Damages
    End Function

    ''' <summary>
    ''' Sends the whole damage list to one stored procedure as a table-valued parameter, with Action
    ''' choosing what the procedure does (SaveData by default). The result is True only when the
    ''' first returned row has an ErrorNumber of 0. A nonzero ErrorNumber, or a missing DataSet,
    ''' table or row, gives False and a log entry. Exceptions are logged and rethrown rather than
    ''' turned into False.
    ''' </summary>
    Public Function AddOrDeleteTicketDamages(ByVal TicketNumber As String,
                                             ByVal damages As List(Of ParkingDamage),
                                             Optional Action As Enums.Actions = Enums.Actions.SaveData) As Boolean
        ' The result is set by assigning to the function name, and every branch below assigns it
        ' before the function ends.
        Dim cmd As SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            cmd = New SqlCommand("[val].[AddUpdateOrDeleteParkingDamages]")
            cmd.CommandType = Data.CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar, 50)).Value = TicketNumber
            ' The enum is sent as its underlying integer value.
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' The DataTable built by CreateDamageTable must match, column for column, the table
            ' type the procedure declares for @ParkingDamagesList, or the call fails and the
            ' exception is rethrown.
            cmd.Parameters.Add(New SqlParameter("@ParkingDamagesList", SqlDbType.Structured)).Value = CreateDamageTable(damages)
            ' This uses the same PropertyID rule as RetrieveTicketDamages: the value is read on
            ' every call and the parameter is added only when it is above 1.
            _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
            If _PropertyID > 1 Then
                With cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int))
                    .Value = _PropertyID
                End With
            End If
            ds = GetDataSetFromCommand(cmd)

            'Check for store procedure errors
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The procedure reports its own errors as a result row rather than by
                        ' raising them. A DBNull ErrorNumber makes CInt throw, and that exception
                        ' reaches the caller through the catch block.
                        Dim _ErrorNumber As Integer = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                        If _ErrorNumber <> 0 Then
                            'An error ocurred 
                            '**Don't use result as number of records added/updated/deleted since it could be different from expected
                            'Specially when replacing a list
                            AddOrDeleteTicketDamages = False

                            ' Writes every error column the procedure returns, including number,
                            ' severity, state, procedure, line and message, into a single log
                            ' entry.
                            _log.Error(String.Format("An error ocurred on method {0}, CardDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddCardAction", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        Else
                            AddOrDeleteTicketDamages = True
                        End If
                    Else
                        ' A result table with no rows counts as a failure, because the success
                        ' check depends on the first row's ErrorNumber.
                        AddOrDeleteTicketDamages = False
                        _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddCardAction", "CardDAL"))
                    End If
                Else
                    AddOrDeleteTicketDamages = False
                    _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables = 0, expecting > 0 ", "AddCardAction", "CardDAL"))
                End If
            Else
                AddOrDeleteTicketDamages = False
                _log.Error(String.Format("An error ocurred on method {0}, , {1}. DS variable is nothing", "AddCardAction", "CardDAL"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, , {1}.", "AddCardAction", "CardDAL"), ex)
            AddOrDeleteTicketDamages = False
            ' After the log entry, the caller receives the original exception instead of a False
            ' return.
            Throw
        Finally
            ' Runs on both the False paths and the rethrow path, so the command and DataSet are
            ' released either way.
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
    End Function

#End Region

End Class
End Namespace
